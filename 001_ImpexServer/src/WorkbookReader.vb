' Opens an Excel workbook with Aspose.Cells, from a file path or from a byte array, and looks up
' cells and named ranges in it by worksheet. Type and Version are plain settable properties that
' callers fill in after matching the workbook to a mapping. Any load failure surfaces as a
' MappingException, and GetCell and GetRange take a safe flag that makes them return Nothing
' instead of throwing when a lookup fails.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Aspose.Cells

Public NotInheritable Class WorkbookReader
    ''' <summary>
    ''' Matches ".xls", ".xlsb", ".xlsm" and ".xlsx" at the end of the string in any letter case, so
    ''' ".XLSX" passes but ".csv" and ".xlsxx" do not.
    ''' </summary>
    Private Shared ReadOnly Extensions As _
        New Regex("\.xls[bmx]?$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' The logger for this class.
    ''' </summary>
    Private Shared ReadOnly Log As Jade.Logging.ILog = Jade.Logging.LogManager.GetLogger(GetType(WorkbookReader))

    ''' <summary>
    ''' The shared constructor runs once before the first instance is created, so the Aspose license
    ''' is applied before any workbook is loaded.
    ''' </summary>
    Shared Sub New()
        Dim lic As New License()
        lic.SetLicense("Aspose.Cells.lic")
    End Sub

    Public Sub New(ByVal filePath As String)
        Dim ext = System.IO.Path.GetExtension(filePath)
        ' The extension is checked before the workbook is opened, so "data.csv" fails at once with
        ' the extension in the message.
        If (IsValidExtension(ext) = False) Then
            Throw New MappingException(My.Resources.Resources.WORKBOOK_INVALID_EXTENSION, ext)
        End If
        Try
            Me._Workbook = New Workbook(filePath)
        Catch fnfex As FileNotFoundException
            Throw New MappingException(fnfex, My.Resources.Resources.WORKBOOK_NOT_FOUND)
        Catch ex As Exception
            Log.Error(My.Resources.Resources.WORKBOOK_LOAD_FAILED, ex)
            Throw New MappingException(ex, My.Resources.Resources.WORKBOOK_LOAD_FAILED)
        End Try
        ' Name keeps only the file name, so "C:\in\Book1.xlsx" becomes "Book1.xlsx".
        Me._Name = Path.GetFileName(filePath)
    End Sub

    ''' <summary>
    ''' No extension check is made on this path; the name is kept only for reporting, and the
    ''' read-only stream is disposed after loading.
    ''' </summary>
    Friend Sub New(ByVal name As String, ByVal content As Byte())
        Me._Name = name
        Using ms = New MemoryStream(content, False)
            Try
                Me._Workbook = New Workbook(ms)
            Catch ex As Exception
                Log.Error(My.Resources.Resources.WORKBOOK_LOAD_FAILED, ex)
                Throw New MappingException(ex, My.Resources.Resources.WORKBOOK_LOAD_FAILED)
            End Try
        End Using
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return Me._Name
        End Get
    End Property
    Private _Name As String

    Public ReadOnly Property Workbook() As Workbook
        Get
            Return Me._Workbook
        End Get
    End Property
    Private _Workbook As Workbook

    Public Property Type() As String
        Get
            Return Me._Type
        End Get

        Set(value As String)
            Me._Type = value
        End Set
    End Property

    Private _Type As String

    Public Property Version() As String
        Get
            Return Me._Version
        End Get

        Set(value As String)
            Me._Version = value
        End Set
    End Property

    Private _Version As String

    Public Function GetCell(ByVal wsName As String, ByVal cellName As String, Optional ByVal safe As Boolean = False) As Cell
        Dim ws = Me.Worksheets(wsName)
        If (ws Is Nothing) Then
            ' In safe mode a missing worksheet gives Nothing, which lets callers probe a workbook
            ' without handling exceptions.
            If safe Then Return Nothing

            Throw New MappingException(My.Resources.Resources.WORKSHEET_NOT_FOUND, wsName)
        End If

        Dim cell As Cell = Nothing
        Try
            ' A malformed cell name makes this indexer throw, and the failure is handled with the
            ' same safe-mode rule as a missing worksheet.
            cell = ws.Cells(cellName)
        Catch ex As Exception
            If (safe = True) Then
                Return Nothing
            End If
            Throw New MappingException(ex, "Failed to get cell: {0}", cellName)
        End Try

        If (cell Is Nothing) Then
            If (safe = True) Then Return Nothing
            Throw New MappingException(My.Resources.Resources.WORKSHEET_CELL_NOT_FOUND, cellName)
        End If

        Return cell
    End Function

    Public Function GetRange(ByVal wsName As String, ByVal rangeName As String, Optional ByVal safe As Boolean = False) As Cell
        ' The name is first looked up as given, as a workbook-level range, then qualified with the
        ' worksheet, so sheet "Data" and range "Total" falls back to "Data!Total".
        Dim range = Me.Worksheets.GetRangeByName(rangeName)
        ' Try and locate relative range for the given worksheet.
        If (range Is Nothing AndAlso wsName IsNot Nothing) Then
            range = Me.Worksheets.GetRangeByName(String.Format("{0}!{1}", wsName, rangeName))
        End If
        If (range Is Nothing) Then
            If safe Then Return Nothing

            Throw New MappingException(My.Resources.Resources.WORKSHEET_RANGE_NOT_FOUND, rangeName)
        End If

        ' Now we need to get the first cell of that range.
        Dim cell = range.Item(0, 0)
        If (cell Is Nothing) Then
            If safe Then Return Nothing

            Throw New MappingException("Cell not found in range: {0}", rangeName)
        End If

        Return cell
    End Function

    Friend ReadOnly Property Worksheets() As WorksheetCollection
        Get
            ' Worksheets reads straight from the loaded workbook, so GetCell and GetRange always
            ' see its current sheets.
            Return Me.Workbook.Worksheets
        End Get
    End Property

    Friend Shared Function HasValidExtension(ByVal filePath As String) As Boolean
        ' For example "C:\in\Report.XLSM" gives ".XLSM", which matches because the pattern ignores
        ' case.
        Return IsValidExtension(System.IO.Path.GetExtension(filePath))
    End Function

    Friend Shared Function IsValidExtension(ByVal ext As String) As Boolean
        Return Extensions.IsMatch(ext)
    End Function
End Class
