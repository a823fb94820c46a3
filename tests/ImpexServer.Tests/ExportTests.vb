Imports Impex.Services
Imports Jade.Logging
Imports Jade.Services
Imports Jade.Services.Tasks
Imports NPOI.SS.UserModel
Imports ProspectDirector.Core.Plugins

''' <summary>
''' ExportWorkbook, GetWorkbook and GetTemplate through WorkbookServiceClient.
''' </summary>
Public Class ExportTests

    Private ReadOnly Client As New WorkbookServiceClient()

    ''' <summary>
    ''' xUnit builds a new instance of the class for every fact, so LoadPlatform runs before each
    ''' test; it creates WorkDir, reloads data/platform.xml and opens the plug-in's services.
    ''' </summary>
    Public Sub New()
        LoadPlatform()
    End Sub

    ''' <summary>Makes a Budget workbook of the given cells the only template.</summary>
    Private Shared Sub UseTemplate(ext As String, ParamArray cells() As Object)
        ' Every stored template of the plug-in is deleted first, so the workbook added next is the
        ' only template. Its file name, "budget" plus ext, decides the extension of the exported
        ' file.
        PluginFile.DeleteFiles(PluginID, "template")
        AddTemplate("budget" & ext, "Budget", BudgetWorkbook(ext, cells))
    End Sub

    ''' <summary>
    ''' Entity 2 and type Budget are the defaults. Finish waits on the task, so the status returned
    ''' is final and its tags and messages are complete.
    ''' </summary>
    Private Function Export(Optional entity As Integer = 2, Optional fileType As String = "Budget") As TaskStatusDTO
        Return Finish(Client.ExportWorkbook(New ExportRequest With {.EntityID = entity, .FileType = fileType}).Data)
    End Function

    Private Shared Function Sheet(status As TaskStatusDTO) As ISheet
        Using stream = File.OpenRead(status.Tags("path"))
            Return WorkbookFactory.Create(stream).GetSheet("Summary")
        End Using
    End Function

    ''' <summary>
    ''' This gives Nothing instead of creating the row or cell. Tests can then assert that an export
    ''' never wrote a cell, such as A16 or C20.
    ''' </summary>
    Private Shared Function Cell(sheet As ISheet, name As String) As ICell
        Dim ref As New NPOI.SS.Util.CellReference(name)
        Return sheet.GetRow(ref.Row)?.GetCell(ref.Col)
    End Function

    <Fact>
    Public Sub ExportWorkbook_WritesEveryColumnClass_IntoTheTemplate()
        ' The import stores values for entity 2 through the budget mapping, including two list
        ' rows at A14 and A15. The export then has stored data to write back.
        ImportTests.Import(Nothing, "B2", True, "B3", #3/1/2026#, "B4", 1234.5, "B5", 42, "B6", 9000000000.0,
                           "B7", "Moon base", "B8", "Green", "B9", "c, a", "B10", "Gemini", "B11", "Ann Lee", "B12", "2",
                           "A14", "Fuel", "B14", 100, "A15", "Food", "B15", 50)
        ' The template's D1 holds "name", and the assertion below expects "Apollo" there, so the
        ' export overwrites that cell.
        UseTemplate(".xlsx", "D1", "name")
        Dim status = Export()
        Assert.False(status.Failed, Messages(status))
        ' The exported name is the type and the entity name, with the extension taken from the
        ' template ("budget.xlsx").
        Assert.Equal("Budget - Apollo.xlsx", status.Tags("name"))
        Assert.Equal(Path.Combine(WorkDir, "Workbooks"), Path.GetDirectoryName(status.Tags("path")))
        Dim ws = Sheet(status)
        Assert.True(Cell(ws, "B2").BooleanCellValue)
        Assert.Equal(#3/1/2026#, Cell(ws, "B3").DateCellValue.Value)
        ' B12 was imported as the text "2", but the export writes it as the number 2.
        Assert.Equal({1234.5, 42, 9000000000.0, 2}, {"B4", "B5", "B6", "B12"}.Select(Function(n) Cell(ws, n).NumericCellValue))
        ' B9 was imported as "c, a" and comes back as "a,c": the items are reordered and have no
        ' space after the comma.
        Assert.Equal({"Apollo", "Moon base", "Green", "a,c", "Gemini", "Ann Lee", "Fuel", "Food"},
                     {"D1", "B7", "B8", "B9", "B10", "B11", "A14", "A15"}.Select(Function(n) Cell(ws, n).StringCellValue))
        Assert.Equal({100.0, 50.0}, {"B14", "B15"}.Select(Function(n) Cell(ws, n).NumericCellValue))
        ' Only the two imported list rows are written, so the row after them is never created.
        Assert.Null(Cell(ws, "A16"))
    End Sub

    <Fact>
    Public Sub ExportWorkbook_FailsWithoutPermissionTemplateMappingOrOnAMappedFormula_UnlessDebugging()
        ImportTests.Import(Nothing, "B7", "Moon base")
        ' B4 is a mapped cell, and the template holds a formula in it. Without debug output, the
        ' export must refuse to overwrite it.
        UseTemplate(".xlsx", "B4", "=1+1")
        ' Each key is a text that the failed status must contain. Entity 4 is denied, Quote has no
        ' template, and the formula fails with its location.
        Dim cases As New Dictionary(Of String, TaskStatusDTO) From {
            {Resources.EXPORT_DENIED, Export(entity:=4)},
            {Resources.EXPORT_NO_TEMPLATE, Export(fileType:="Quote")},
            {"Worksheet: Summary, Cell: B4", Export()}}
        ' With debug output on, the formula is reported by the column's error mode (Warn), kept,
        ' and the extension's other cells are still exported.
        LogManager.DebugEnabled = True
        ' Finally resets the shared debug flag, so a failed assertion cannot leave it on for later
        ' tests.
        Try
            Dim status = Export()
            Assert.False(status.Failed, Messages(status))
            Assert.Contains("Worksheet: Summary, Cell: B4", Messages(status))
            Dim ws = Sheet(status)
            ' CellFormula gives the formula without its leading "=".
            Assert.Equal("1+1", Cell(ws, "B4").CellFormula)
            ' ?. turns a missing B7 into a failed equality instead of a NullReferenceException.
            Assert.Equal("Moon base", Cell(ws, "B7")?.StringCellValue)
        Finally
            LogManager.DebugEnabled = False
        End Try
        ' A1 no longer reads "Budget", so the template fails the mapping's selector. This replaces
        ' the formula template, so it has to come after the debug checks.
        UseTemplate(".xlsx", "A1", "Quote")
        cases(Resources.SELECTOR_NO_MATCH) = Export()
        For Each pair In cases
            Assert.True(pair.Value.Failed)
            Assert.Contains(pair.Key, Messages(pair.Value))
            ' No failed export sets tags, so no file name or path is reported.
            Assert.Empty(pair.Value.Tags)
        Next
    End Sub

    <Fact>
    Public Sub ExportWorkbook_WritesDefaultsItemsListColumnsAndDataTags_InTheTemplatesFormat()
        ' This import still uses the default mapping. The UseMapping call below only affects the
        ' export.
        ImportTests.Import(Nothing, "B9", "b", "A14", "Fuel", "A15", "Food")
        ImportTests.UseMapping("<data-tags><data-tag cell=""D1"" url=""entity/nope"" /></data-tags><extension id=""Budget"">" &
                               "<column id=""Title""><cell name=""B7"" default=""untitled"" null=""n/a"" /></column>" &
                               "<column id=""Total""><cell name=""B4"" null=""none"" /></column><column id=""Count""><cell name=""B5"" /></column>" &
                               "<column id=""Tags"" true=""yes"" false=""no""><cell name=""C9"" item=""b"" /><cell name=""D9"" item=""c"" /></column>" &
                               "</extension><extension id=""Lines"" max-cols=""3""><column id=""Item""><cell name=""A20"" /></column></extension>")
        ' An .xls template is used here, so the export must write the legacy format. D1 and B5
        ' hold values the mapped cells may or may not overwrite.
        UseTemplate(".xls", "D1", "kept", "B5", 7, "B20", "=1+1")
        Dim status = Export()
        Assert.False(status.Failed, Messages(status))
        ' An unknown data-tag URL only warns and leaves the template's D1 value, "kept", in place.
        Assert.Contains("Warning | Unable to convert data tag. | URL: entity/nope | Result: Unknown data tag: entity/nope", Messages(status))
        Assert.Equal("Budget - Apollo.xls", status.Tags("name"))
        Dim ws = Sheet(status)
        Assert.IsType(Of NPOI.HSSF.UserModel.HSSFSheet)(ws)
        ' B7 expects its default "untitled" although null="n/a" is also set. B4 gets its null
        ' text. C9 and D9 show the true and false texts for items b and c.
        Assert.Equal({"kept", "untitled", "none", "yes", "no", "Fuel"},
                     {"D1", "B7", "B4", "C9", "D9", "A20"}.Select(Function(n) Cell(ws, n).StringCellValue))
        ' Count has no stored value and no null text, so the template's 7 in B5 is blanked.
        Assert.Equal(CellType.Blank, Cell(ws, "B5").CellType)
        ' The formula in B20 survives, and C20 is never created, although two list rows were
        ' imported.
        Assert.Equal("1+1", Cell(ws, "B20").CellFormula)
        Assert.Null(Cell(ws, "C20"))
    End Sub

    <Fact>
    Public Sub GetWorkbook_AnswersTheStoredCopy_OrWorkbookNotFound()
        ' Before any import, entity 2 has no stored workbook, so the service throws and gives the
        ' WorkbookNotFound code.
        Dim ex = Assert.Throws(Of ServiceException)(Function() Client.GetWorkbook(New WorkbookRequest With {.EntityID = 2, .FileType = "Budget"}))
        Assert.Equal(CInt(IWorkbookService.Error.WorkbookNotFound), ex.Code)
        ImportTests.Import(Nothing, "B7", "Moon base")
        ' The file type is given in lower case here, yet the stored Budget workbook is still
        ' found. FileName is the name given at import.
        Dim wb = Client.GetWorkbook(New WorkbookRequest With {.EntityID = 2, .FileType = "budget"}).Data
        Assert.Equal("budget.xlsx", wb.FileName)
        Assert.Equal("Moon base", New WorkbookReader(wb.FilePath).GetCell("Summary", "B7").StringValue)
    End Sub

    <Fact>
    Public Sub GetTemplate_AnswersAFreshCopy_OrTemplateNotFound()
        UseTemplate(".xlsx")
        Dim first = Client.GetTemplate("Budget").Data
        Dim second = Client.GetTemplate("Budget").Data
        Assert.Equal("budget.xlsx", first.FileName)
        Assert.Equal(Path.Combine(WorkDir, "Templates"), Path.GetDirectoryName(first.FilePath))
        ' Each call gives a new file, so two calls give different paths. Both copies hold the
        ' stored template's bytes.
        Assert.NotEqual(first.FilePath, second.FilePath)
        Assert.Equal(PluginFile.Load(PluginID, "template", "Budget").GetContent(), File.ReadAllBytes(first.FilePath))
        Dim ex = Assert.Throws(Of ServiceException)(Function() Client.GetTemplate("Quote"))
        Assert.Equal(CInt(IWorkbookService.Error.TemplateNotFound), ex.Code)
    End Sub

End Class
