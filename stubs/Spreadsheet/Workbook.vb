' Stand-in for the commercial spreadsheet library's workbook, worksheets and named ranges. The work
' is handed on to NPOI, which reads and writes .xls and .xlsx/.xlsm files.
Imports System.Text.RegularExpressions
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace Aspose.Cells

    Public Class Workbook
        Friend ReadOnly Book As IWorkbook

        Public Sub New(path As String)
            Me.New(New MemoryStream(ReadFile(path), False))
        End Sub

        ''' <summary>The format is found from the content, and Save writes the same format.</summary>
        Public Sub New(stream As Stream)
            Book = WorkbookFactory.Create(stream)
            Worksheets = New WorksheetCollection(Me)
        End Sub

        Public ReadOnly Property Worksheets As WorksheetCollection

        Public Sub Save(path As String)
            Using stream = IO.File.Create(path)
                Book.Write(stream, False)
            End Using
        End Sub

        Private Shared Function ReadFile(path As String) As Byte()
            If Not IO.File.Exists(path) Then Throw New FileNotFoundException("Workbook not found.", path)
            Return IO.File.ReadAllBytes(path)
        End Function
    End Class

    Public Class WorksheetCollection
        Private ReadOnly Owner As Workbook

        Friend Sub New(owner As Workbook)
            Me.Owner = owner
        End Sub

        ''' <summary>Nothing when the workbook has no sheet of that name.</summary>
        Default Public ReadOnly Property Item(name As String) As Worksheet
            Get
                Dim sheet = Owner.Book.GetSheet(name)
                If sheet Is Nothing Then Return Nothing
                Return New Worksheet(Owner, sheet)
            End Get
        End Property

        ''' <summary>A workbook-level name, or "Sheet!Name" for a name scoped to that sheet;
        ''' Nothing when there is none.</summary>
        Public Function GetRangeByName(name As String) As Range
            Dim sheetIndex = -1
            Dim bang = name.LastIndexOf("!"c)
            If bang >= 0 Then
                sheetIndex = Owner.Book.GetSheetIndex(name.Substring(0, bang).Trim("'"c))
                If sheetIndex < 0 Then Return Nothing
                name = name.Substring(bang + 1)
            End If
            For Each defined In Owner.Book.GetNames(name)
                If defined.SheetIndex <> sheetIndex Then Continue For
                Dim first = New AreaReference(defined.RefersToFormula, Owner.Book.SpreadsheetVersion).FirstCell
                Dim ws = Item(first.SheetName)
                If ws Is Nothing Then Return Nothing
                Return New Range(ws.Cells(first.Row, first.Col))
            Next
            Return Nothing
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly Owner As Workbook
        Friend ReadOnly Sheet As ISheet

        Friend Sub New(owner As Workbook, sheet As ISheet)
            Me.Owner = owner
            Me.Sheet = sheet
            Cells = New Cells(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Sheet.SheetName
            End Get
        End Property

        Public ReadOnly Property Cells As Cells
    End Class

    Public Class Cells
        Private Shared ReadOnly CellName As New Regex("^\$?[A-Za-z]{1,3}\$?[0-9]{1,7}$")
        Private ReadOnly Sheet As Worksheet

        Friend Sub New(sheet As Worksheet)
            Me.Sheet = sheet
        End Sub

        ''' <summary>A cell by its name, such as "B3"; a name that is not a cell reference throws.</summary>
        Default Public ReadOnly Property Item(name As String) As Cell
            Get
                If name Is Nothing OrElse Not CellName.IsMatch(name) Then
                    Throw New ArgumentException("Invalid cell name: " & name)
                End If
                Dim ref As New CellReference(name)
                Return Item(ref.Row, ref.Col)
            End Get
        End Property

        ''' <summary>A cell by its zero-based row and column.</summary>
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Cell
            Get
                Return New Cell(Sheet, row, column)
            End Get
        End Property
    End Class

    ''' <summary>A named range, reached through its top-left cell.</summary>
    Public Class Range
        Private ReadOnly First As Cell

        Friend Sub New(first As Cell)
            Me.First = first
        End Sub

        Default Public ReadOnly Property Item(rowOffset As Integer, columnOffset As Integer) As Cell
            Get
                Return First.Worksheet.Cells(First.Row + rowOffset, First.Column + columnOffset)
            End Get
        End Property
    End Class

    ''' <summary>The library's licence. It holds no key and applies none; the library works
    ''' without it.</summary>
    Public Class License
        Public Sub SetLicense(licenseName As String)
        End Sub
    End Class

End Namespace
