' Loads per-column override settings from an overrides XML document into a case-insensitive
' dictionary keyed by extension and column ID. The constructor only checks the root format
' attribute and keeps the document; Init must be called afterwards to fill the dictionary, and
' GetOverride returns Nothing until then. Each column's first override element becomes an Override
' object, and it is stored only when it changes something relative to the column it sits under.
' Validate checks the same stored document against the overrides schema through SchemaValidator.
Imports Jade.Core.Extensions
Imports System.Xml.Linq
Imports System.Xml.Schema

Friend NotInheritable Class MappingOverrides
    Inherits Dictionary(Of String, MappingOverrides.[Override])
    ' Note: If the overrides format changes, increase the constant below.
    Private Const OVERRIDES_FORMAT As Integer = 1

    Private ReadOnly Document As XDocument

    Friend Sub New(ByVal doc As XDocument)
        ' Key lookups ignore case, so "Sales:Amount" and "SALES:amount" find the same entry.
        MyBase.New(StringComparer.OrdinalIgnoreCase)

        ' The format is checked before the document is kept, so an unsupported document never
        ' produces an instance.
        ValidateFormat(doc)
        Me.Document = doc
    End Sub

    ''' <summary>
    ''' Each column element must contain at least one override element, since First throws
    ''' InvalidOperationException on an empty sequence.
    ''' </summary>
    Friend Sub Init()
        For Each xExt As XElement In Document.Root.Elements(XName.Get("extension", ""))
            Dim extID = xExt.@id

            For Each xCol As XElement In xExt.Elements(XName.Get("column", ""))
                Dim colID = xCol.@id
                ' Process the override info using the ext/col ID as defaults.
                Dim o = New [Override](xCol.Elements(XName.Get("override", "")).First(), extID, colID)
                ' Keep this one only if it actually contains an override.
                If o.IsOverride(extID, colID) Then
                    ' The indexer in AddOverride replaces any earlier entry, so a repeated
                    ' extension and column pair keeps the last one read.
                    AddOverride(extID, colID, o)
                End If
            Next
        Next
    End Sub

    Friend Function GetOverride(ByVal extID As String, ByVal colID As String) As [Override]
        Dim value As [Override] = Nothing
        ' A pair with no stored override yields Nothing rather than an exception, which covers
        ' columns whose override matched their defaults.
        If (Me.TryGetValue(GetKey(extID, colID), value) = False) Then Return Nothing
        Return value
    End Function

    Private Function GetKey(ByVal extID As String, ByVal colID As String) As String
        ' For example, extension "Sales" and column "Amount" give the key "Sales:Amount".
        Return extID + ":" + colID
    End Function

    Private Sub AddOverride(ByVal extID As String, ByVal colID As String, ByVal col As [Override])
        Me(GetKey(extID, colID)) = col
    End Sub

    Friend Sub Validate(ByVal handler As ValidationEventHandler)
        SchemaValidator.ValidateOverrides(Document, handler)
    End Sub

    Private Shared Sub ValidateFormat(ByVal doc As XDocument)
        Dim formatStr = doc.Root.@format
        ' A missing, empty or whitespace-only format attribute is treated as the current format.
        If (String.IsNullOrWhiteSpace(formatStr)) Then
            ' The format is optional, default to the current version.
            Return
        End If

        Dim format = 0
        ' A non-numeric value such as "v1" throws here; a number other than 1, such as "2", throws
        ' below.
        If (Integer.TryParse(formatStr, format) = False) Then
            ' The format is invalid.
            Throw New MappingException(My.Resources.Resources.OVERRIDES_INVALID_FORMAT, formatStr)
        End If

        If (format = OVERRIDES_FORMAT) Then Return
        ' The format is not supported.
        Throw New MappingException(My.Resources.Resources.OVERRIDES_INVALID_FORMAT, format)
    End Sub

    Friend NotInheritable Class [Override]
        Friend ReadOnly ExtID As String
        Friend ReadOnly ColID As String
        Friend ReadOnly Depth As Integer?
        Private _ErrorMode As Mapping.ErrorMode?

        Friend ReadOnly Property ErrorMode() As Mapping.ErrorMode?
            Get
                Return Me._ErrorMode
            End Get
        End Property

        Friend Sub New(ByVal e As XElement, ByVal extID As String, ByVal colID As String)
            ' An ext or col attribute on the override element redirects the column; without one,
            ' the enclosing extension and column IDs are used.
            Me.ExtID = If(e.@ext, extID)
            Me.ColID = If(e.@col, colID)

            If (e.@depth IsNot Nothing) Then
                ' A non-integer depth throws a FormatException, while zero or a negative depth
                ' leaves Depth without a value.
                Dim d = Integer.Parse(e.@depth)
                ' The depth must be > 0.
                If (d > 0) Then Me.Depth = d
            End If

            ' A blank on-error attribute leaves ErrorMode without a value; otherwise the text is
            ' converted to a Mapping.ErrorMode through ToEnum.
            Dim oe = e.@<on-error>
            If (String.IsNullOrWhiteSpace(oe) = False) Then Me._ErrorMode = oe.ToEnum(Of Mapping.ErrorMode)(True)
        End Sub

        ''' <summary>
        ''' Returns True when the override redirects to a different extension or column (ignoring
        ''' case) or sets a depth or error mode, so an element that merely repeats its own IDs is
        ''' dropped by Init.
        ''' </summary>
        Friend Function IsOverride(ByVal extID As String, ByVal colID As String) As Boolean
            If Not String.Equals(Me.ExtID, extID, StringComparison.OrdinalIgnoreCase) Then Return True
            If Not String.Equals(Me.ColID, colID, StringComparison.OrdinalIgnoreCase) Then Return True
            If Me.Depth.HasValue AndAlso Me.Depth.Value > 0 Then Return True
            If Me.ErrorMode.HasValue Then Return True
            Return False
        End Function
    End Class
End Class
