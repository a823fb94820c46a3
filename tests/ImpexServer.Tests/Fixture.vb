Imports Jade.Data
Imports Jade.Server.Services
Imports Jade.Server.Services.Tasks
Imports Jade.Services.Tasks
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Plugins

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test platform (data/platform.xml), workbooks written for a test, and task waiting.
''' </summary>
Friend Module Fixture

    Friend ReadOnly DataDir As String = Path.Combine(AppContext.BaseDirectory, "data")
    Friend ReadOnly WorkDir As String = Path.Combine(DataDir, "work")

    ''' <summary>Loads the test platform and opens the plug-in's services, as the host does.</summary>
    Friend Sub LoadPlatform()
        Directory.CreateDirectory(WorkDir)
        PlatformData.Load(Path.Combine(DataDir, "platform.xml"))
        ServiceHost.Open(GetType(Mapping).Assembly)
    End Sub

    Friend ReadOnly Property PluginID As Guid
        Get
            Return Plugin.Load("Impex").PluginID.Value
        End Get
    End Property

    ''' <summary>Stores a mapping as the import of mappings does.</summary>
    Friend Sub AddMapping(xml As String, Optional name As String = "mapping.xml")
        Dim map As New Mapping(XDocument.Parse(xml), name)
        Dim file As New PluginFile(PluginID, name, "translation", map.Type)
        file.SetMetadataXML(map.GetMetadata())
        file.SetStringContent(map.GetContent())
        file.Persist()
    End Sub

    ''' <summary>
    ''' Writes an .xlsx workbook. Cells are keyed "Sheet!B2"; a string starting with "=" is a
    ''' formula. Names are keyed "Name" (workbook) or "Sheet!Name" (sheet scope).
    ''' </summary>
    Friend Function MakeWorkbook(cells As Dictionary(Of String, Object),
                                 Optional names As Dictionary(Of String, String) = Nothing,
                                 Optional ext As String = ".xlsx") As String
        Dim book As IWorkbook = If(ext = ".xls", New NPOI.HSSF.UserModel.HSSFWorkbook(), New XSSFWorkbook())
        For Each pair In cells
            Dim parts = pair.Key.Split("!"c)
            Dim sheet = If(book.GetSheet(parts(0)), book.CreateSheet(parts(0)))
            Dim ref As New NPOI.SS.Util.CellReference(parts(1))
            Dim row = If(sheet.GetRow(ref.Row), sheet.CreateRow(ref.Row))
            Dim cell = row.CreateCell(ref.Col)
            Select Case True
                Case TypeOf pair.Value Is Boolean : cell.SetCellValue(CBool(pair.Value))
                Case TypeOf pair.Value Is Date
                    cell.SetCellValue(CDate(pair.Value))
                    cell.CellStyle = book.CreateCellStyle()
                    cell.CellStyle.DataFormat = 14
                Case TypeOf pair.Value Is String AndAlso CStr(pair.Value).StartsWith("=")
                    cell.SetCellFormula(CStr(pair.Value).Substring(1))
                Case TypeOf pair.Value Is String : cell.SetCellValue(CStr(pair.Value))
                Case Else : cell.SetCellValue(CDbl(pair.Value))
            End Select
        Next
        For Each pair In If(names, New Dictionary(Of String, String))
            Dim name = book.CreateName()
            Dim parts = pair.Key.Split("!"c)
            name.NameName = parts.Last()
            If parts.Length = 2 Then name.SheetIndex = book.GetSheetIndex(parts(0))
            name.RefersToFormula = pair.Value
        Next
        Directory.CreateDirectory(WorkDir)
        Dim path = IO.Path.Combine(WorkDir, Guid.NewGuid().ToString() & ext)
        Using stream = File.Create(path)
            book.Write(stream, False)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Writes a workbook that the test mapping (data/mappings/budget.xml) detects: a Summary sheet with
    ''' A1 "Budget", A2 "Approved" and SizeCell naming B12, then the given cell name / value pairs.
    ''' </summary>
    Friend Function BudgetWorkbook(ext As String, ParamArray cells() As Object) As String
        Dim values As New Dictionary(Of String, Object) From {{"Summary!A1", "Budget"}, {"Summary!A2", "Approved"}}
        For i = 0 To cells.Length - 1 Step 2
            values("Summary!" & CStr(cells(i))) = cells(i + 1)
        Next
        Return MakeWorkbook(values, New Dictionary(Of String, String) From {{"SizeCell", "Summary!$B$12"}}, ext)
    End Function

    ''' <summary>Stores a workbook as the plug-in's template for a type.</summary>
    Friend Sub AddTemplate(name As String, type As String, workbook As String)
        Dim file As New PluginFile(PluginID, name, "template", type)
        file.SetContent(IO.File.ReadAllBytes(workbook))
        file.SetMetadataXML(<metadata type=<%= type %> version="1"/>)
        file.Persist()
    End Sub

    ''' <summary>Waits for a task and answers its final status.</summary>
    Friend Function Finish(task As TaskDTO) As TaskStatusDTO
        Return ServiceTask.Wait(task.ID)
    End Function

    ''' <summary>Every message of a status, with its details, one per line.</summary>
    Friend Function Messages(status As TaskStatusDTO) As String
        Return String.Join(Environment.NewLine,
            status.Messages.Select(Function(m) String.Join(" | ", {m.Level, m.Text}.Concat(m.Info))))
    End Function

End Module
