' Mapping turns an XML mapping document into an in-memory tree of worksheets, extensions, columns
' and cells for one import or export run. The constructor checks the root's format attribute and
' reads metadata from the first workbook element. InitImport or InitExport then walks every
' worksheet element and fills Worksheets with only the cells flagged for that direction. Overrides
' loaded earlier through InitOverrides can move a column into another extension, which is created
' on demand. Each nested class keeps its source XElement, so later steps read child elements
' straight from the document.
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Linq
Imports Jade.Logging
Imports Jade.Core.Extensions
Imports Impex.Server.My.Resources
Imports System.Xml.Serialization

'to use Impex Server only
Friend NotInheritable Class Mapping
    ''' <summary>
    ''' The only format number ValidateFormat accepts when the root carries a format attribute.
    ''' </summary>
    Private Const MAPPING_FORMAT As Int32 = 1

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(Mapping))

    Private ReadOnly Document As XDocument
    ''' <summary>
    ''' Stays Nothing until InitOverrides runs; the null-conditional lookup in InitMapping then
    ''' finds no override, so each column stays in its own extension.
    ''' </summary>
    Private [Overrides] As MappingOverrides

    Friend ReadOnly Property Name As String
    Friend ReadOnly Property Type As String
    Friend ReadOnly Property Version As String
    Friend ReadOnly Property Priority As Int32
    Friend ReadOnly Property Worksheets As List(Of Worksheet) = New List(Of Worksheet)

    ''' <summary>
    ''' ValidateFormat runs before any field is set, so a bad format throws early; First() throws if
    ''' the root has no workbook element, and a non-numeric priority makes Int32.Parse throw.
    ''' </summary>
    Friend Sub New(doc As XDocument, mappingName As String)
        ValidateFormat(doc)
        Me.Document = doc
        Me.Name = mappingName
        Dim workbook As XElement = doc.Root.Elements(XName.Get("workbook")).First()
        Me.Type = workbook.@type
        Me.Version = workbook.@version

        If workbook.@priority IsNot Nothing Then
            Me.Priority = Int32.Parse(workbook.@priority)
        Else
            ' A missing priority gets the largest Int32, so it sorts after every mapping that
            ' states one.
            Me.Priority = Int32.MaxValue
        End If
    End Sub

    ''' <summary>
    ''' Sums cells-bearing extensions over the kept worksheets; it returns zero until InitImport or
    ''' InitExport has run.
    ''' </summary>
    Friend Function CountExtensions() As Int32
        Dim count As Int32 = 0
        For Each Worksheet As Worksheet In Me.Worksheets
            count += Worksheet.Extensions.Count
        Next
        Return count
    End Function

    Friend Sub InitImport()
        InitMapping(True)
    End Sub

    Friend Sub InitExport()
        InitMapping(False)
    End Sub

    ''' <summary>
    ''' Each worksheet gets a fresh ExtensionMap, so an override can only target extension IDs
    ''' within the same worksheet.
    ''' </summary>
    Private Sub InitMapping(import As Boolean)
        For Each Worksheet As Worksheet In GetWorksheets(Me.Document)
            Dim map As New ExtensionMap()

            For Each Extension As Extension In GetExtensions(Worksheet)
                ' The extension joins the map before its columns are read, so an override that
                ' names this extension's own ID reuses this object instead of creating a copy.
                map.Add(Extension)

                For Each Column As Column In GetColumns(Extension)
                    ' Overrides are looked up by the pair of extension ID and column ID.
                    Dim ovr As MappingOverrides.Override = [Overrides]?.GetOverride(Extension.ID, Column.ID)
                    If ovr Is Nothing Then
                        If import Then
                            Extension.AddCellsImported(Column)
                        Else
                            Extension.AddCellsExported(Column)
                        End If
                    Else
                        ' Returns the extension already mapped under the override's ID, or creates
                        ' a copy of the current extension under that ID and adds it to the map.
                        Dim ext As Extension = map.GetExtension(ovr.ExtID, Extension)
                        ' The clone takes its ID and Depth from the override, and the override's
                        ' error mode when it has one.
                        Dim col As New Column(Column, ext, ovr) 'clone this column into the other extension
                        If import Then
                            ext.AddCellsImported(col)
                        Else
                            ext.AddCellsExported(col)
                        End If
                    End If
                Next
            Next

            ' map.List keeps insertion order, so extensions come out in document order, each
            ' on-demand one right after the extension that created it; extensions that received no
            ' cells are dropped.
            For Each Extension As Extension In map.List
                If Extension.Cells.Any Then
                    Worksheet.Extensions.Add(Extension)
                End If
            Next

            ' A worksheet with no cell-bearing extension is left out of Worksheets entirely.
            If Worksheet.Extensions.Any Then
                Me.Worksheets.Add(Worksheet)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Must be called before InitImport or InitExport, because InitMapping reads the overrides
    ''' while it walks the columns.
    ''' </summary>
    Friend Sub InitOverrides(doc As XDocument)
        Me.[Overrides] = New MappingOverrides(doc)
        Me.[Overrides].Init()
    End Sub

    ''' <summary>
    ''' Reads only the first label child of the cell's element and returns Nothing when there is
    ''' none.
    ''' </summary>
    Friend Function GetLabel(cell As Cell) As Label
        Dim labelElement As XElement = cell.XmlElement.Elements(XName.Get("label")).FirstOrDefault()
        If labelElement Is Nothing Then
            Return Nothing
        End If
        Return New Label(labelElement)
    End Function

    Friend Function GetContent() As String
        ' SaveOptions.None serializes the document with indentation.
        Return Me.Document.ToString(SaveOptions.None)
    End Function

    Friend Function GetMetadata() As XElement
        Return Me.Document.Root.Elements(XName.Get("workbook")).First()
    End Function

    ''' <summary>
    ''' Schema problems are reported through the handler rather than returned.
    ''' </summary>
    Friend Sub Validate(handler As ValidationEventHandler)
        SchemaValidator.ValidateMapping(Me.Document, handler)
    End Sub

    ''' <summary>
    ''' A missing or blank format is accepted; "x" throws with the raw text, and "2" throws with the
    ''' parsed number 2.
    ''' </summary>
    Private Shared Sub ValidateFormat(doc As XDocument)
        Dim value As String = doc.Root.@format
        If Not String.IsNullOrWhiteSpace(value) Then
            Dim format As Int32 = 0
            If Not Int32.TryParse(value, format) Then
                Throw New MappingException(MAPPING_INVALID_FORMAT, value)
            End If
            If format <> MAPPING_FORMAT Then
                Throw New MappingException(MAPPING_INVALID_FORMAT, format)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Trims the element text and turns empty or whitespace-only text into Nothing.
    ''' </summary>
    Private Shared Function GetValue(e As XElement) As String
        Dim value As String = e.Value?.Trim()
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        End If
        Return value
    End Function

    ''' <summary>
    ''' Base for the node wrappers; holding the XElement lets the iterator functions read children
    ''' later.
    ''' </summary>
    Friend MustInherit Class Element
        Friend ReadOnly Property XmlElement As XElement
        Protected Sub New(e As XElement)
            XmlElement = e
        End Sub
    End Class

    Friend NotInheritable Class Worksheet
        Inherits Element

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property DataTags As List(Of DataTag) = New List(Of DataTag)
        Friend ReadOnly Property Extensions As List(Of Extension) = New List(Of Extension)

        ''' <summary>
        ''' Data tags are read here, while Extensions stays empty until InitMapping fills it.
        ''' </summary>
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Me.Name = e.@name

            For Each col In e.Elements(XName.Get("data-tags")).Elements(XName.Get("data-tag"))
                Me.DataTags.Add(New DataTag(col, Me))
            Next
        End Sub
    End Class

    Friend NotInheritable Class DataTag
        Inherits Element

        Friend ReadOnly Property Cell As String
        Friend ReadOnly Property URL As String
        Friend ReadOnly Property Worksheet As Worksheet

        Friend Sub New(e As XElement, ws As Worksheet)
            MyBase.New(e)
            Me.Worksheet = ws
            Me.Cell = e.@cell
            Me.URL = e.@url
        End Sub
    End Class

    Friend NotInheritable Class Extension
        Inherits Element

        Friend ReadOnly Property ID As String
        Friend ReadOnly Property MaxRows As Int32?
        Friend ReadOnly Property MaxCols As Int32?
        Friend ReadOnly Property ScanAll As Boolean
        Friend ReadOnly Property Worksheet As Worksheet
        Friend ReadOnly Property Cells As List(Of Cell) = New List(Of Cell)

        ''' <summary>
        ''' When both max-rows and max-cols are present, only max-rows is read and MaxCols stays
        ''' Nothing.
        ''' </summary>
        Friend Sub New(e As XElement, ws As Worksheet)
            MyBase.New(e)
            Me.Worksheet = ws
            ID = e.@id
            If e.@<max-rows> IsNot Nothing Then
                Me.MaxRows = Int32.Parse(e.@<max-rows>)
            ElseIf e.@<max-cols> IsNot Nothing Then
                Me.MaxCols = Int32.Parse(e.@<max-cols>)
            End If
            ' A missing all attribute means False; Boolean.Parse accepts "true" or "false" in any
            ' case and throws on other text.
            ScanAll = Boolean.Parse(If(e.@all, Boolean.FalseString))
        End Sub

        ''' <summary>
        ''' Copy used for override targets: it shares the source's XmlElement, takes a new ID,
        ''' starts with no cells and leaves ScanAll False.
        ''' </summary>
        Friend Sub New(that As Extension, extId As String)
            MyBase.New(that.XmlElement)
            Me.ID = extId
            MaxCols = that.MaxCols
            MaxRows = that.MaxRows
            Worksheet = that.Worksheet
        End Sub

        ''' <summary>
        ''' Builds the column's cells and keeps those whose import flag is set; AddCellsExported
        ''' does the same with the export flag.
        ''' </summary>
        Friend Sub AddCellsImported(col As Column)
            For Each Cell As Cell In GetCells(col)
                If Cell.Import Then
                    Cells.Add(Cell)
                End If
            Next
        End Sub

        Friend Sub AddCellsExported(col As Column)
            For Each Cell As Cell In GetCells(col)
                If Cell.Export Then
                    Cells.Add(Cell)
                End If
            Next
        End Sub
    End Class

    Friend NotInheritable Class Column
        Inherits Element

        ''' <summary>
        ''' Default true marker, added alongside "Yes" when no true attribute is given.
        ''' </summary>
        Friend Const ANY_VALUE As String = "{any}"
        Friend Const NULL_VALUE As String = "{null}"

        Friend ReadOnly Property ID As String
        Friend ReadOnly Property Depth As Int32?
        Friend ReadOnly Property EntityType As String
        ''' <summary>
        ''' Warn unless an on-error attribute is present or an override supplies a mode.
        ''' </summary>
        Friend ReadOnly Property ErrorMode As ErrorMode = ErrorMode.Warn
        Friend ReadOnly Property [TrueValue] As String
        Friend ReadOnly Property TrueValues As HashSet(Of String)
        Friend ReadOnly Property [FalseValue] As String
        Friend ReadOnly Property FalseValues As HashSet(Of String)
        Friend ReadOnly Property Extension As Extension
        Friend ReadOnly Property Worksheet As Worksheet
            Get
                Return Me.Extension.Worksheet
            End Get
        End Property

        Friend Sub New(e As XElement, ext As Extension)
            MyBase.New(e)
            Me.Extension = ext
            ID = e.@id
            EntityType = e.@<ent-type>
            If e.@<on-error> IsNot Nothing Then
                ErrorMode = e.@<on-error>.ToEnum(Of ErrorMode)(True)
            End If

            ' A missing or blank true attribute gives ["Yes", "{any}"] and TrueValue "Yes"; true="
            ' Y, yes ,," gives ["Y", "yes"] and TrueValue "Y", and the case-insensitive set also
            ' matches "YES".
            Dim true_defs As List(Of String) = Split(e.@<true>, "Yes", ANY_VALUE)
            ' With no false attribute the only false value is "{null}".
            Dim false_defs As List(Of String) = Split(e.@<false>, NULL_VALUE)
            TrueValue = true_defs.First()
            TrueValues = New HashSet(Of String)(true_defs, StringComparer.OrdinalIgnoreCase)
            FalseValue = false_defs.First()
            FalseValues = New HashSet(Of String)(false_defs, StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>
        ''' Only this override constructor sets Depth; the clone shares the source's true and false
        ''' sets by reference.
        ''' </summary>
        Friend Sub New(that As Column, ext As Extension, ovr As MappingOverrides.Override)
            MyBase.New(that.XmlElement)
            Extension = ext
            ID = ovr.ColID
            Depth = ovr.Depth
            EntityType = that.EntityType
            ErrorMode = If(ovr.ErrorMode, that.ErrorMode)
            TrueValue = that.TrueValue
            TrueValues = that.TrueValues
            FalseValue = that.FalseValue
            FalseValues = that.FalseValues
        End Sub

        ''' <summary>
        ''' Splits on commas, trims each entry, drops empty ones and falls back to the given
        ''' defaults when nothing is left.
        ''' </summary>
        Private Function Split(csv As String, ParamArray defs As String()) As List(Of String)
            Dim result As New List(Of String)
            If Not String.IsNullOrWhiteSpace(csv) Then
                For Each val In csv.Trim.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    If Not String.IsNullOrWhiteSpace(val) Then
                        result.Add(val.Trim)
                    End If
                Next
            End If
            If result.Count = 0 Then
                result.AddRange(defs)
            End If
            Return result
        End Function
    End Class

    Friend NotInheritable Class Cell
        Inherits Element

        Friend ReadOnly Property Import As Boolean
        Friend ReadOnly Property Export As Boolean
        Friend ReadOnly Property Name As String
        Friend ReadOnly Property DefaultValue As String
        Friend ReadOnly Property NullValue As String
        Friend ReadOnly Property NullValues As HashSet(Of String)
        Friend ReadOnly Property Item As String
        ''' <summary>
        ''' Comma unless the separator attribute is present; an empty attribute is taken as is.
        ''' </summary>
        Friend ReadOnly Property Separator As String = ","
        Friend ReadOnly Property Value As ListItemValue = ListItemValue.Value
        Friend ReadOnly Property Column As Column
        Friend ReadOnly Property IsRange As Boolean
        Friend ReadOnly Property Extension As Extension
            Get
                Return Me.Column.Extension
            End Get
        End Property
        Friend ReadOnly Property Worksheet As Worksheet
            Get
                Return Me.Column.Extension.Worksheet
            End Get
        End Property

        ''' <summary>
        ''' A missing import or export attribute means True, so cells take part in both directions
        ''' unless they opt out.
        ''' </summary>
        Friend Sub New(e As XElement, col As Column, asRange As Boolean)
            MyBase.New(e)
            Me.Column = col
            Me.IsRange = asRange

            Name = e.@name
            Import = Boolean.Parse(If(e.@import, Boolean.TrueString))
            Export = Boolean.Parse(If(e.@export, Boolean.TrueString))
            Item = e.@item
            DefaultValue = e.@default

            ' The first listed value becomes NullValue. When the attribute is missing or blank,
            ' both NullValue and NullValues stay Nothing. When it lists no value (only commas),
            ' NullValue stays Nothing and NullValues is empty.
            If Not String.IsNullOrWhiteSpace(e.@null) Then
                Dim src As String() = e.@null.Trim.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                Dim values As New List(Of String)(src.Select(Function(x) x.Trim()))
                NullValue = values.FirstOrDefault()
                NullValues = New HashSet(Of String)(values, StringComparer.OrdinalIgnoreCase)
            End If

            ' The separator text is used untrimmed, so whitespace in it is significant.
            If e.@separator IsNot Nothing Then
                Me.Separator = e.@separator
            End If

            If e.@value IsNot Nothing Then
                Me.Value = e.@value.ToEnum(Of ListItemValue)(True)
            End If
        End Sub

        ''' <summary>
        ''' Makes a non-range copy under a new name, sharing NullValues by reference with the source
        ''' cell.
        ''' </summary>
        Friend Sub New(that As Cell, cellName As String)
            MyBase.New(that.XmlElement)
            Column = that.Column
            IsRange = False
            Me.Name = cellName
            Import = that.Import
            Export = that.Export
            Item = that.Item
            Separator = that.Separator
            Value = that.Value
            DefaultValue = that.DefaultValue
            NullValue = that.NullValue
            NullValues = that.NullValues
        End Sub
    End Class

    ''' <summary>
    ''' Label text and target cell read from a cell's label element.
    ''' </summary>
    Friend NotInheritable Class Label
        Friend ReadOnly Property Cell As String
        Friend ReadOnly Property Text As String

        Friend Sub New(e As XElement)
            Cell = e.@cell
            ' Text is trimmed, and blank text becomes Nothing.
            Text = GetValue(e)
        End Sub
    End Class

    ''' <summary>
    ''' Case-insensitive lookup by extension ID, with List keeping the order in which extensions
    ''' were added.
    ''' </summary>
    Private NotInheritable Class ExtensionMap
        Inherits Dictionary(Of String, Extension)

        Friend ReadOnly List As List(Of Extension)

        Friend Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
            Me.List = New List(Of Extension)
        End Sub

        Friend Overloads Sub Add(ext As Extension)
            ' Indexer assignment lets a repeated ID replace the lookup entry without throwing,
            ' while List still holds both objects.
            MyBase.Item(ext.ID) = ext
            List.Add(ext)
        End Sub

        ''' <summary>
        ''' With "B" already mapped, an override naming "b" returns that extension because the
        ''' comparer ignores case.
        ''' </summary>
        Friend Function GetExtension(id As String, src As Extension) As Extension
            Dim ext As Extension = Nothing
            If Not MyBase.TryGetValue(id, ext) Then
                ext = New Extension(src, id)
                Add(ext)
            End If
            Return ext
        End Function
    End Class

    ''' <summary>
    ''' Yields the trimmed text of every version element under every workbook element.
    ''' </summary>
    Friend Iterator Function GetVersions() As IEnumerable(Of String)
        For Each Element As XElement In Me.Document.Root.Elements(XName.Get("workbook")).Elements(XName.Get("version"))
            Yield Element.Value.Trim()
        Next
    End Function

    ''' <summary>
    ''' Each enumeration builds new Worksheet objects, so every InitMapping call starts from fresh,
    ''' empty extension lists.
    ''' </summary>
    Private Shared Iterator Function GetWorksheets(doc As XDocument) As IEnumerable(Of Worksheet)
        For Each Element As XElement In doc.Root.Elements(XName.Get("worksheet"))
            Yield New Worksheet(Element)
        Next
    End Function

    ''' <summary>
    ''' Builds data tags the same way the Worksheet constructor does, yielding new objects on each
    ''' enumeration.
    ''' </summary>
    Private Shared Iterator Function GetDataTags(ws As Worksheet) As IEnumerable(Of DataTag)
        For Each Element As XElement In ws.XmlElement.Elements(XName.Get("data-tags")).Elements(XName.Get("data-tag"))
            Yield New DataTag(Element, ws)
        Next
    End Function

    Private Shared Iterator Function GetExtensions(ws As Worksheet) As IEnumerable(Of Extension)
        For Each Element As XElement In ws.XmlElement.Elements(XName.Get("extension"))
            Yield New Extension(Element, ws)
        Next
    End Function

    Private Shared Iterator Function GetColumns(ext As Extension) As IEnumerable(Of Column)
        For Each Element As XElement In ext.XmlElement.Elements(XName.Get("column"))
            Yield New Column(Element, ext)
        Next
    End Function

    ''' <summary>
    ''' All cell elements come first, then all range elements, so a cell, range, cell sequence
    ''' yields both cells before the range.
    ''' </summary>
    Private Shared Iterator Function GetCells(col As Column) As IEnumerable(Of Cell)
        For Each e As XElement In col.XmlElement.Elements(XName.Get("cell"))
            Yield New Cell(e, col, asRange:=False)
        Next
        For Each e As XElement In col.XmlElement.Elements(XName.Get("range"))
            Yield New Cell(e, col, asRange:=True)
        Next
    End Function

    ''' <summary>
    ''' Column error modes; Warn is the default when nothing is set.
    ''' </summary>
    Friend Enum ErrorMode As Int32
        Fail
        Warn
        Ignore
    End Enum

    ''' <summary>
    ''' Cells default to Value when no value attribute is given.
    ''' </summary>
    Friend Enum ListItemValue As Int32
        CustomID
        Label
        Value
    End Enum

End Class
