Imports ProspectDirector.Core.Plugins
Imports Jade.Data.Entities
Imports System.Xml.Linq

''' <summary>
''' Picks the first mapping, in priority order, whose worksheet, cell and range rules all match
''' the workbook.
''' </summary>
Friend NotInheritable Class MappingSelector
    ''' <summary>
    ''' The logger for this class.
    ''' </summary>
    Private Shared ReadOnly Log As Jade.Logging.ILog = Jade.Logging.LogManager.GetLogger(GetType(MappingSelector))

    ''' <summary>
    ''' A list of all mapping types sorted by priority.
    ''' </summary>
    Private ReadOnly MetadataList _
        As New List(Of Metadata)

    ''' <summary>
    ''' A dictionary of all mapping types.
    ''' Keyed by mapping type. Then keyed by version.
    ''' </summary>
    Private ReadOnly TypeMap _
        As New Dictionary(Of String, Dictionary(Of String, Metadata))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Creates a selector for the given package ID and type.
    ''' If the type string is null then it will consider all types.
    ''' </summary>
    ''' <param name="pluginID">The package ID.</param>
    ''' <param name="reqType">The mapping type.</param>
    Friend Sub New(ByVal pluginID As Guid, Optional ByVal reqType As String = Nothing)
        LoadTypes(pluginID, reqType)
    End Sub

    ''' <summary>
    ''' Returns the best mapping for the given reader.
    ''' </summary>
    ''' <param name="reader">The file to be mapped.</param>
    ''' <param name="mapping">Rare flag to populate the mapping.</param>
    ''' <returns>The best mapping for the document.</returns>
    Friend Function [Select](ByVal reader As WorkbookReader, Optional ByVal mapping As Boolean = False) As Mapping
        ' We now loop through each type, returning the first one that is a match.
        ' Lets hope there is no ambiguity!
        For Each md In Me.MetadataList
            ' A mapping with no worksheet rules matches every workbook, so its priority
            ' decides what it shadows.
            Dim match As Boolean = True

            ' Worksheet rules.
            For Each xSheet As XElement In md.Root.Elements(XName.Get("worksheet", ""))
                Dim wsName = xSheet.@name
                ' Check the worksheet exists.
                If (reader.Worksheets(wsName) Is Nothing) Then
                    ' This only leaves the worksheet loop, which is enough because the
                    ' remaining rules belong to later sheets.
                    match = False
                    Exit For
                End If

                ' Cell rules.
                For Each xCell As XElement In xSheet.Elements(XName.Get("cell", ""))
                    Dim name = xCell.@name
                    ' safe = True returns Nothing for a bad cell name or a missing cell
                    ' instead of throwing, so the next mapping can still be tried.
                    Dim c = reader.GetCell(wsName, name, True)
                    If (c Is Nothing) Then
                        match = False
                        Exit For
                    End If

                    Dim value = xCell.@value
                    Dim val = c.StringValueWithoutFormat
                    ' The comparison is ordinal and case-sensitive against the unformatted
                    ' cell value.
                    If String.Equals(value, val) = False Then
                        match = False
                        Exit For
                    End If
                Next

                ' Exit For above only leaves the cell loop, so the failure is carried out of
                ' the worksheet loop here.
                If (match = False) Then Exit For

                ' Range rules.
                For Each xRange As XElement In xSheet.Elements(XName.Get("range", ""))
                    Dim name = xRange.@name
                    Dim c = reader.GetRange(wsName, name, True)
                    If (c Is Nothing) Then
                        match = False
                        Exit For
                    End If

                    Dim value = xRange.@value
                    ' A range rule without a value only requires the range to exist, unlike
                    ' cell rules, which always compare.
                    If value IsNot Nothing Then
                        Dim val = c.StringValueWithoutFormat
                        If String.Equals(value, val) = False Then
                            match = False
                            Exit For
                        End If
                    End If
                Next

                If (match = False) Then Exit For
            Next

            ' The reader is tagged even when no mapping is built, which is the whole result of
            ' a detect-only call.
            If match Then
                ' We have found a matching mapping type/version.
                reader.Type = md.Type
                reader.Version = md.Version

                ' Detect-only call: the caller reads reader.Type and reader.Version instead.
                If (mapping = False) Then Return Nothing

                ' We also have to load and build the mapping.
                Dim pf = PluginFile.Load(md.ID)
                Dim doc = pf.GetDocument()

                Return New Mapping(doc, pf.FileName)
            End If
        Next
        ' This happens when no type can be found that matches.
        Throw New MappingException(My.Resources.Resources.SELECTOR_NO_MATCH)
    End Function

    ''' <summary>
    ''' Loads all the types and populates both the global list and
    ''' the type map. Supports a package ID and filter.
    ''' </summary>
    Private Sub LoadTypes(ByVal pluginID As Guid, ByVal reqType As String)
        ' We only want mapping XML files.
        Dim files As IEnumerable(Of PluginFile)
        ' A blank or whitespace reqType is treated as no filter.
        If (String.IsNullOrWhiteSpace(reqType) = False) Then
            ' When we only want a particular type.
            files = PluginFile.List(pluginID, "translation", reqType)
        Else
            ' We want all available types.
            files = PluginFile.List(pluginID, "translation")
        End If

        ' Load the metadata for each type.
        For Each pf In files
            ' We use the StringComparer as the type/version are case-insensitive.
            Dim typeDict As Dictionary(Of String, Metadata) = Nothing
            ' The outer key is the file's SubType, while the inner key is the version read
            ' from the XML.
            If (Me.TypeMap.TryGetValue(pf.SubType, typeDict) = False) Then
                ' New mapping type found.
                typeDict = New Dictionary(Of String, Metadata)(StringComparer.OrdinalIgnoreCase)
                Me.TypeMap(pf.SubType) = typeDict
            End If

            ' A repeated version under one SubType replaces the dictionary entry, but both
            ' stay in MetadataList and can still be selected.
            Dim meta As New Metadata(pf)
            ' Populate the inner dictionary.
            typeDict(meta.Version) = meta

            ' Add the new metadata object to the list.
            Me.MetadataList.Add(meta)
        Next

        ' TypeMap is empty only when no files were listed at all.
        If (Me.TypeMap.Count = 0) Then
            If (String.IsNullOrWhiteSpace(reqType) = False) Then
                ' We tried to fetch types for a filter that did not exist.
                Throw New MappingException(My.Resources.Resources.SELECTOR_NO_MAPPING_TYPE, reqType)
            End If
            ' We tried to fetch types for all types and found nothing. Fatal!
            Throw New MappingException(My.Resources.Resources.SELECTOR_NO_MAPPING_FILES)
        End If

        ' Now lets sort the master list based on priority.
        ' We sort the list upon reading of the files.
        ' This way we do not need to sort every time we want to select a type.
        Me.MetadataList.Sort(Function(x, y) x.Priority.CompareTo(y.Priority))
    End Sub

    ''' <summary>
    ''' The processed metadata for a plugin file.
    ''' </summary>
    Private NotInheritable Class Metadata
        Friend Property ID As Guid
        Friend Property FileName As String
        Friend Property Type As String
        Friend Property Version As String
        Friend Property Priority As Integer
        Friend Property Root As XElement

        Friend Sub New(ByVal pf As PluginFile)
            Me.ID = pf.Id
            Me.FileName = pf.FileName
            ' Extract out the metadata from the mapping XML file.
            Me.Root = pf.GetMetadataXML().Root
            ' Type comes from the XML root and may differ from the SubType used as the TypeMap
            ' key.
            Me.Type = Me.Root.@type
            Me.Version = Me.Root.@version

            ' Set the priority. Default to max if not set.
            If (Me.Root.@priority IsNot Nothing) Then
                ' A non-numeric priority throws. Lower values are tried first, and List.Sort
                ' is unstable, so equal priorities have no fixed order.
                Me.Priority = Integer.Parse(Me.Root.@priority)
            Else
                ' A missing priority sorts last.
                Me.Priority = Integer.MaxValue
            End If
        End Sub
    End Class
End Class
