' Stand-in for the commercial spreadsheet library's cell, handing the work on to NPOI. A cell that
' the sheet does not hold reads as empty and is made when a value is put into it.
Imports System.Globalization
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace Aspose.Cells

    Public Enum CellValueType
        IsNull
        IsBool
        IsDateTime
        IsNumeric
        IsString
        IsError
        IsUnknown
    End Enum

    Public Class Cell
        Private Const DATE_FORMAT As Short = 14

        Public ReadOnly Property Worksheet As Worksheet
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer

        Friend Sub New(sheet As Worksheet, row As Integer, column As Integer)
            Worksheet = sheet
            Me.Row = row
            Me.Column = column
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return New CellReference(Row, Column).FormatAsString()
            End Get
        End Property

        Private Function Peek() As ICell
            Return Worksheet.Sheet.GetRow(Row)?.GetCell(Column)
        End Function

        Private Function Touch() As ICell
            Dim r = If(Worksheet.Sheet.GetRow(Row), Worksheet.Sheet.CreateRow(Row))
            Return If(r.GetCell(Column), r.CreateCell(Column))
        End Function

        Public ReadOnly Property IsFormula As Boolean
            Get
                Dim c = Peek()
                Return c IsNot Nothing AndAlso c.CellType = CellType.Formula
            End Get
        End Property

        ''' <summary>The type of the value, or of a formula's last result.</summary>
        Public ReadOnly Property Type As CellValueType
            Get
                Dim c = Peek()
                If c Is Nothing Then Return CellValueType.IsNull
                Dim kind = If(c.CellType = CellType.Formula, c.CachedFormulaResultType, c.CellType)
                Select Case kind
                    Case CellType.Blank : Return CellValueType.IsNull
                    Case CellType.Boolean : Return CellValueType.IsBool
                    Case CellType.String : Return CellValueType.IsString
                    Case CellType.Error : Return CellValueType.IsError
                    Case CellType.Numeric
                        Return If(DateUtil.IsCellDateFormatted(c), CellValueType.IsDateTime, CellValueType.IsNumeric)
                    Case Else : Return CellValueType.IsUnknown
                End Select
            End Get
        End Property

        Public Property Value As Object
            Get
                Select Case Type
                    Case CellValueType.IsBool : Return BoolValue
                    Case CellValueType.IsDateTime : Return DateTimeValue
                    Case CellValueType.IsNumeric : Return Peek().NumericCellValue
                    Case CellValueType.IsNull : Return Nothing
                    Case Else : Return StringValueWithoutFormat
                End Select
            End Get
            Set(value As Object)
                PutValue(value)
            End Set
        End Property

        Public ReadOnly Property BoolValue As Boolean
            Get
                Return Peek().BooleanCellValue
            End Get
        End Property

        Public ReadOnly Property DateTimeValue As Date
            Get
                Return Peek().DateCellValue.Value
            End Get
        End Property

        ''' <summary>The value as the cell's number format shows it.</summary>
        Public ReadOnly Property StringValue As String
            Get
                Dim t = Type
                If t <> CellValueType.IsNumeric AndAlso t <> CellValueType.IsDateTime Then Return StringValueWithoutFormat
                Dim c = Peek()
                Return New DataFormatter(CultureInfo.CurrentCulture).FormatRawCellContents(
                    c.NumericCellValue, c.CellStyle.DataFormat, c.CellStyle.GetDataFormatString())
            End Get
        End Property

        ''' <summary>The value as plain text; an empty cell gives "".</summary>
        Public ReadOnly Property StringValueWithoutFormat As String
            Get
                Dim c = Peek()
                Select Case Type
                    Case CellValueType.IsNull : Return String.Empty
                    Case CellValueType.IsBool : Return If(c.BooleanCellValue, "TRUE", "FALSE")
                    Case CellValueType.IsDateTime : Return DateTimeValue.ToString(CultureInfo.CurrentCulture)
                    Case CellValueType.IsNumeric : Return c.NumericCellValue.ToString(CultureInfo.CurrentCulture)
                    Case CellValueType.IsError : Return FormulaError.ForInt(c.ErrorCellValue).String
                    Case Else : Return c.StringCellValue
                End Select
            End Get
        End Property

        Public Sub PutValue(value As Boolean)
            Touch().SetCellValue(value)
        End Sub

        Public Sub PutValue(value As Double)
            Touch().SetCellValue(value)
        End Sub

        Public Sub PutValue(value As String)
            Touch().SetCellValue(value)
        End Sub

        ''' <summary>Writes the date and gives the cell a date format if it has none.</summary>
        Public Sub PutValue(value As Date)
            Dim c = Touch()
            c.SetCellValue(value)
            If Not DateUtil.IsCellDateFormatted(c) Then
                Dim style = Worksheet.Owner.Book.CreateCellStyle()
                style.CloneStyleFrom(c.CellStyle)
                style.DataFormat = DATE_FORMAT
                c.CellStyle = style
            End If
        End Sub

        ''' <summary>Writes a value of any type; Nothing clears the cell.</summary>
        Public Sub PutValue(value As Object)
            Select Case True
                Case value Is Nothing : Peek()?.SetBlank()
                Case TypeOf value Is Boolean : PutValue(CBool(value))
                Case TypeOf value Is Date : PutValue(CDate(value))
                Case TypeOf value Is String : PutValue(CStr(value))
                Case TypeOf value Is IConvertible AndAlso IsNumeric(value) : PutValue(CDbl(value))
                Case Else : PutValue(value.ToString())
            End Select
        End Sub
    End Class

End Namespace
