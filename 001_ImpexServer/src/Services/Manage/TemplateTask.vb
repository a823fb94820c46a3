Imports System.IO
Imports System.IO.Compression
Imports Impex.Server.Licensing
Imports Impex.Services.Manage
Imports Jade.Data
Imports Jade.Server.Services.Tasks
Imports Jade.Services.Tasks
Imports ProspectDirector.Core.Plugins

Namespace Services.Manage

Friend NotInheritable Class TemplateTask
    Inherits ServiceTask

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>Plugin ID that templates will be imported into.</summary>
  '''---------------------------------------------------------------------------------------------------

  Private ReadOnly PluginID As Guid

  ''' <summary> Mapping types from the plugin. </summary>

  Private MappingSelector As MappingSelector

  ''' <summary> Set of template mapping types that are being imported. </summary>

  Private ReadOnly TemplateTypes As New HashSet(Of String)

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Creates a new template import task.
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
  ''' Runs the import template task.
  ''' </summary>
  '''
  ''' <param name="pluginID">Plugin ID that will be imported into.</param>
  ''' <param name="req">Package DTO containing the template archive.</param>
  '''
  ''' <returns>Task DTO for the import task.</returns>
  '''---------------------------------------------------------------------------------------------------

  Friend Shared Function RunImport(pluginID As Guid, req As PackageDTO) As TaskDTO
    Dim task As New TemplateTask(pluginID)

    task.RunTask(AddressOf task.ImportTemplatesTask, req)

    Return New TaskDTO(task.Id)

  End Function

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Imports templates from a zip archive.
  ''' </summary>
  '''
  ''' <param name="state">Package DTO containing the template archive.</param>
  '''---------------------------------------------------------------------------------------------------

  Private Sub ImportTemplatesTask(state As Object)
    Dim req = DirectCast(state, PackageDTO)

    Try

      Using New CoreSession
        Using New CoreTransaction

          ImportTemplates(req)

        End Using
      End Using

    Catch ex As MappingException
      AddError(ex.Message)

      Failed = True
    End Try

  End Sub

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Delete existing template files from the plugin as they will be replaced by
  ''' the incoming templates.
  ''' </summary>
  '''---------------------------------------------------------------------------------------------------

  Private Sub DeleteTemplates()
    PluginFile.DeleteFiles(PluginID, "template")

  End Sub

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Imports the given package DTO containing a zip archive of template files.
  ''' 
  ''' The archive should only contain template files (Microsoft Office workbooks
  ''' containing mapping information). It should not have any folder structure, just
  ''' a flat list of files.
  ''' 
  ''' If existing templates will be deleted and completely replaced by the new set
  ''' of templates. Valid templates are loaded into the plugin.
  ''' </summary>
  '''
  ''' <param name="req">Package DTO containing the template archive.</param>
  '''---------------------------------------------------------------------------------------------------

  Private Sub ImportTemplates(req As PackageDTO)
    AddSteps(1)

    Dim fileCount = CountTemplates(req.FilePath)

    AddSteps(fileCount * 3)

    LoadMappingTypes()

    NextStep()

    Dim first = True

    For Each xTemplate In UnPackFiles(req.FilePath)
      NextStep()

      Validate(xTemplate)

      NextStep()

      If first Then
        DeleteTemplates()

        first = False
      End If

      SaveTemplate(xTemplate)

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
  ''' <returns>File content.</returns>
  '''---------------------------------------------------------------------------------------------------

  Private Function UnPackFile(entry As ZipArchiveEntry) As Template
    SetAction(My.Resources.TEMPLATE_UNPACKING_FILE, entry.FullName)

    Dim fileSize = entry.Length

    If fileSize >= Int32.MaxValue Then
      Throw New MappingException(My.Resources.TEMPLATE_FILE_TOO_BIG)
    End If

    Dim bytes(0 To Convert.ToInt32(fileSize) - 1) As Byte
    Dim stream As New MemoryStream(bytes)

    Using fileStream = entry.Open()
      fileStream.CopyTo(stream)
    End Using

    Return New Template With {
      .Name = entry.Name,
      .Content = bytes
    }

  End Function

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Counts the number of template files in the given archive.
  ''' </summary>
  '''
  ''' <param name="filePath">Path to the archive file.</param>
  '''
  ''' <returns>Number of template files in the archive.</returns>
  '''---------------------------------------------------------------------------------------------------

  Private Function CountTemplates(filePath As String) As Integer
    Dim fileCount = 0

    Using fileStream As New System.IO.FileStream(filePath, FileMode.Open, FileAccess.Read)
      Using archive As New ZipArchive(fileStream, ZipArchiveMode.Read, True)
        For Each xEntry In archive.Entries
          If IsTemplate(xEntry) Then
            fileCount += 1
          End If
        Next
      End Using
    End Using

    If fileCount = 0 Then
      Throw New MappingException(My.Resources.TEMPLATE_NO_FILES_FOUND)
    End If

    If Not MaxTemplateValidator.HasUnlimited() Then
      Dim max = MaxTemplateValidator.GetMax()

      If fileCount > max Then
        Throw New MappingException(My.Resources.TEMPLATE_LICENSE_RESTRICTION)
      End If
    End If

    Return fileCount

  End Function

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Determines if the entry is a template file by checking the file extension.
  ''' </summary>
  '''
  ''' <param name="entry">Archive entry to examine.</param>
  '''
  ''' <returns>True if the file is a template; otherwise, False.</returns>
  '''---------------------------------------------------------------------------------------------------

  Private Function IsTemplate(entry As ZipArchiveEntry) As Boolean
    If String.IsNullOrWhiteSpace(entry.Name) Then Return False

    Return WorkbookReader.HasValidExtension(entry.Name)

  End Function

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Get all of the valid mapping type/versions that are associated with this plugin.
  ''' </summary>
  '''---------------------------------------------------------------------------------------------------

  Private Sub LoadMappingTypes()
    ' Load all of the mapping types that are in the plugin.

    MappingSelector = New MappingSelector(PluginID, Nothing)

  End Sub

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Determines if the template is a valid template have the proper type information
  ''' that can be read.
  ''' </summary>
  '''
  ''' <param name="template">Template to validate.</param>
  '''---------------------------------------------------------------------------------------------------

  Private Sub Validate(template As Template)
    Dim reader As New WorkbookReader(template.Name, template.Content)

    MappingSelector.Select(reader, False)

    template.Type = reader.Type
    template.Version = reader.Version

    If Not TemplateTypes.Add(template.Type) Then
      Throw New MappingException(My.Resources.TEMPLATE_DUPLICATE_TYPE, template.Type)
    End If

  End Sub

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Saves the given template file to the plugin.
  ''' </summary>
  '''
  ''' <param name="template">Template to save.</param>
  '''---------------------------------------------------------------------------------------------------

  Private Sub SaveTemplate(template As Template)
    Dim file As New PluginFile(PluginID, template.Name, "template", template.Type)
    file.SetMetadataXML(
      <metadata type=<%= template.Type %> version=<%= template.Version %>></metadata>)
    file.SetContent(template.Content)
    file.Persist()

  End Sub

  ''' <summary> A template GOO. </summary>

  Private NotInheritable Class Template

    ''' <summary> Filename of the template. </summary>

    Friend Property Name As String

    ''' <summary> File contents of the template. </summary>

    Friend Property Content As Byte()

    ''' <summary> Mapping type of the template. </summary>

    Friend Property Type As String

    ''' <summary> Mapping version of the template. </summary>

    Friend Property Version As String

  End Class

  '''---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Provides an iterator to un-pack all of the template files from given package archive.
  ''' </summary>
  '''
  ''' <param name="filePath">Path to the archive file.</param>
  '''
  ''' <returns>Enumerable collection of template files.</returns>
  '''---------------------------------------------------------------------------------------------------

  Private Iterator Function UnPackFiles(filePath As String) As IEnumerable(Of Template)
    AddInfo(My.Resources.TEMPLATE_UNPACKING)

    SetAction(My.Resources.TEMPLATE_UNPACKING)

    Using fileStream As New System.IO.FileStream(filePath, FileMode.Open, FileAccess.Read)
      Using archive As New ZipArchive(fileStream, ZipArchiveMode.Read, True)
        For Each xEntry In archive.Entries
          If Not IsTemplate(xEntry) Then
            Continue For
          End If

          Yield UnPackFile(xEntry)

        Next
      End Using
    End Using

  End Function

End Class

End Namespace
