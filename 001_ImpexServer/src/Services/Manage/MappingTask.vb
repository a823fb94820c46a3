Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Schema
Imports Impex.Server.Licensing
Imports Impex.Server.Operations
Imports Impex.Services.Manage
Imports Jade.Data
Imports Jade.Server.Services.Tasks
Imports Jade.Services.Tasks
Imports ProspectDirector.Core.Plugins

Namespace Services.Manage

Friend NotInheritable Class MappingTask
    Inherits ServiceTask

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>Plugin ID that mappings will be imported into.</summary>
  '''---------------------------------------------------------------------------------------------------

  Private ReadOnly PluginID As Guid

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>Map of translation types/versions used to check for duplicates.</summary>
  '''---------------------------------------------------------------------------------------------------

  Private ReadOnly VersionMap As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Creates a new mapping import task.
  ''' </summary>
  '''
  ''' <param name="pluginID">Plugin ID that will be imported into.</param>
  '''---------------------------------------------------------------------------------------------------

  Private Sub New(pluginID As Guid)
    MyBase.New()

    Me.PluginID = pluginID

  End Sub

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Runs the import mapping files from the given package DTO task.
  ''' </summary>
  '''
  ''' <param name="pluginID">Plugin ID that will be imported into.</param>
  ''' <param name="req">Package DTO containing the mapping archive.</param>
  '''
  ''' <returns>Task DTO for the import task.</returns>
  '''---------------------------------------------------------------------------------------------------

  Friend Shared Function RunImport(pluginID As Guid, req As PackageDTO) As TaskDTO
    Dim task As New MappingTask(pluginID)

    task.RunTask(AddressOf task.ImportMappingsTask, req)

    Return New TaskDTO(task.Id)

  End Function

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Imports mapping files from a zip archive.
  ''' </summary>
  '''
  ''' <param name="state">Package DTO containing the mapping archive.</param>
  '''---------------------------------------------------------------------------------------------------

  Private Sub ImportMappingsTask(state As Object)
    Dim req = DirectCast(state, PackageDTO)

    Try

      Using New CoreSession
        Using New CoreTransaction

          ImportMappingFiles(req)

        End Using
      End Using

    Catch ex As MappingException
      AddError(ex.Message)

      Failed = True
    End Try

  End Sub

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Delete existing mapping files from the plugin as they will be replaced by the
  ''' incoming mappings.
  ''' </summary>
  '''---------------------------------------------------------------------------------------------------

  Private Sub DeleteMappings()
    PluginFile.DeleteFiles(PluginID, "translation")

  End Sub

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Imports the given package DTO containing a zip archive of mapping files.
  ''' 
  ''' The archive should only contain mapping files (XML files containing a mapping
  ''' export). It should not have any folder structure, just a flat list of files.
  ''' 
  ''' If existing mapping will be deleted and completely replaced by the new mapping files.
  ''' Valid mapping files are loaded into the plugin.
  ''' </summary>
  '''
  ''' <param name="req">Package DTO containing the mapping archive.</param>
  '''---------------------------------------------------------------------------------------------------

  Private Sub ImportMappingFiles(req As PackageDTO)
    Dim fileCount = CountMappingFiles(req.FilePath)

    AddSteps(fileCount * 3)

    Dim first = True

    For Each xMapping In UnPackFiles(req.FilePath)
      NextStep()

      Validate(xMapping)

      NextStep()

      If first Then
        DeleteMappings()

        first = False
      End If

      SaveMapping(xMapping)

      NextStep()

    Next

  End Sub

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Un-packs a file within the archive.
  ''' </summary>
  '''
  ''' <param name="entry">Archive entry to unpack.</param>
  '''
  ''' <returns>New mapping instance.</returns>
  '''---------------------------------------------------------------------------------------------------

  Private Function UnPackMapping(entry As ZipArchiveEntry) As Mapping
    SetAction(My.Resources.MAPPING_UNPACKING_FILE, entry.FullName)

    Using stream = entry.Open()
      Dim xDoc = XDocument.Load(stream, LoadOptions.SetLineInfo)

      Return New Mapping(xDoc, entry.Name)
    End Using

  End Function

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Counts the number of mapping files in the given archive.
  ''' </summary>
  '''
  ''' <param name="filePath">Path to the archive file.</param>
  '''
  ''' <returns>Number of mapping files in the archive.</returns>
  '''---------------------------------------------------------------------------------------------------

  Private Function CountMappingFiles(filePath As String) As Integer
    Dim fileCount = 0

    Using fileStream As New System.IO.FileStream(filePath, FileMode.Open, FileAccess.Read)
      Using archive As New ZipArchive(fileStream, ZipArchiveMode.Read, True)
        For Each xEntry In archive.Entries
          If IsMappingFile(xEntry) Then
            fileCount += 1
          End If
        Next
      End Using
    End Using

    If fileCount = 0 Then
      Throw New MappingException(My.Resources.MAPPING_NO_FILES_FOUND)
    End If

    If Not MaxTranslationValidator.HasUnlimited() Then
      Dim max = MaxTranslationValidator.GetMax()

      If fileCount > max Then
        Throw New MappingException(My.Resources.MAPPING_LICENSE_RESTRICTION)
      End If
    End If

    Return fileCount

  End Function

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Determines if the entry is a mapping file by checking the file extension.
  ''' </summary>
  '''
  ''' <param name="entry">Archive entry to examine.</param>
  '''
  ''' <returns>True if the file is a mapping file; otherwise, False.</returns>
  '''---------------------------------------------------------------------------------------------------

  Private Function IsMappingFile(entry As ZipArchiveEntry) As Boolean
    If String.IsNullOrWhiteSpace(entry.Name) Then Return False

    If Not String.Equals(Path.GetExtension(entry.Name), ".xml", StringComparison.OrdinalIgnoreCase) Then
      Return False
    End If

    Return True

  End Function

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Validates the given mapping based on the XML schema and whether or not a
  ''' mapping with the same type/version already exists.
  ''' </summary>
  '''
  ''' <param name="mapping">Mapping to validate.</param>
  '''---------------------------------------------------------------------------------------------------

  Private Sub Validate(mapping As Mapping)
    AddInfo(My.Resources.MAPPING_VALIDATING_FILE, mapping.Name)
    SetAction(My.Resources.MAPPING_VALIDATING_FILE, mapping.Name)

    Dim errCount = 0

    mapping.Validate(
      Sub(obj As Object, e As ValidationEventArgs)
        If e.Severity = XmlSeverityType.Error Then
          AddWarn("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)

        ElseIf e.Severity = XmlSeverityType.Warning Then
          AddWarn("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)

        End If

        errCount += 1

      End Sub)

    If errCount > 0 Then
      AddError("Found {0} validation error{1}.", errCount, If(errCount = 1, String.Empty, "s"))

      Throw New MappingException(My.Resources.MAPPING_INVALID_FILE)
    End If

    Dim versions As HashSet(Of String) = Nothing

    If Not VersionMap.TryGetValue(mapping.Type, versions) Then
      versions = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

      VersionMap(mapping.Type) = versions
    End If

    ' Check to see if we already have this type of translation in the list.
    If Not versions.Add(mapping.Version) Then
      AddError(My.Resources.MAPPING_DUPLICATE_VERSION, mapping.Version)

      Throw New MappingException(My.Resources.MAPPING_INVALID_FILE)
    End If

  End Sub

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Saves the given mapping file to the plugin.
  ''' </summary>
  '''
  ''' <param name="mapping">Mapping to save.</param>
  '''---------------------------------------------------------------------------------------------------

  Private Sub SaveMapping(mapping As Mapping)
    Dim file As New PluginFile(PluginID, mapping.Name, "translation", mapping.Type)
    file.SetMetadataXML(mapping.GetMetadata())
    file.SetStringContent(mapping.GetContent())
    file.Persist()

  End Sub

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Provides an iterator to un-pack all of the mapping files from given package archive.
  ''' </summary>
  '''
  ''' <param name="filePath">Path to the archive file.</param>
  '''
  ''' <returns>Enumerable collection of mapping files.</returns>
  '''---------------------------------------------------------------------------------------------------

  Private Iterator Function UnPackFiles(filePath As String) As IEnumerable(Of Mapping)
    AddInfo(My.Resources.MAPPING_UNPACKING)

    SetAction(My.Resources.MAPPING_UNPACKING)

    Using fileStream As New System.IO.FileStream(filePath, FileMode.Open, FileAccess.Read)
      Using archive As New ZipArchive(fileStream, ZipArchiveMode.Read, True)
        For Each xEntry In archive.Entries
          If Not IsMappingFile(xEntry) Then
            Continue For
          End If

          Yield UnPackMapping(xEntry)

        Next
      End Using
    End Using

  End Function

End Class

End Namespace
