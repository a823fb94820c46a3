' Service operations for one plugin's stored files: listing translation mappings and templates,
' exporting chosen files for download, starting import tasks, and reading or replacing the single
' overrides XML file. Every operation first resolves the plugin ID through GetPlugin(False), then
' works inside a CoreSession and CoreTransaction when it touches PluginFile records. Both export
' operations share ExportFiles, which differs only by file type and zip name prefix. Imports are
' handed to MappingTask or TemplateTask, which return a TaskDTO. SaveOverrides runs
' ValidateOverrides before any storage work, so rejected content is never persisted.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Xml.Schema
Imports Jade.Data
Imports Jade.Server.Services
Imports Jade.Services
Imports Jade.Services.Contracts
Imports Jade.Services.Tasks
Imports Impex.Services.Manage
Imports ProspectDirector.Core.Plugins

Namespace Services.Manage
Friend NotInheritable Class ManageService
  Inherits Jade.Server.Services.ServiceHost(Of IManageService, ManageService)
  Implements IManageService


#Region " Service Methods "

  <ServiceOperation()> _
  Friend Overloads Function ExportMappings(ByVal req As ExportRequest) As ServiceResponse(Of ExportResponse) Implements IManageService.ExportMappings

    ' The "translation" file type here is the same one ListMappings queries, so IDs from that list
    ' can be exported here.
    Dim res As ExportResponse = ExportFiles(req.FileIDs, "translation", "Translations")
    Return New ServiceResponse(Of ExportResponse)(res)

  End Function

  <ServiceOperation()> _
  Friend Overloads Function ExportTemplates(ByVal req As ExportRequest) As ServiceResponse(Of ExportResponse) Implements IManageService.ExportTemplates

    Dim res As ExportResponse = ExportFiles(req.FileIDs, "template", "Templates")
    Return New ServiceResponse(Of ExportResponse)(res)

  End Function

  <ServiceOperation()> _
  Friend Overloads Function ImportMappings(ByVal req As PackageDTO) As ServiceResponse(Of TaskDTO) Implements IManageService.ImportMappings

    ' PluginID is read with .Value, so a plugin without an ID raises an exception before the
    ' import task is started.
    Dim pluginID As Guid = GetPlugin(False).PluginID.Value

    Dim task As TaskDTO = MappingTask.RunImport(pluginID, req)
    Return New ServiceResponse(Of TaskDTO)(task)

  End Function

  <ServiceOperation()> _
  Friend Overloads Function ImportTemplates(ByVal req As PackageDTO) As ServiceResponse(Of TaskDTO) Implements IManageService.ImportTemplates

    Dim pluginID As Guid = GetPlugin(False).PluginID.Value

    Dim task As TaskDTO = TemplateTask.RunImport(pluginID, req)
    Return New ServiceResponse(Of TaskDTO)(task)

  End Function

  <ServiceOperation()> _
  Friend Overloads Function ListMappings() As ServiceResponse(Of MappingCollection) Implements IManageService.ListMappings

    '---- Get the plugin ID.
    Dim pluginID As Guid = GetPlugin(False).PluginID.Value

    Dim list As New List(Of MappingDTO)

    Using core As New CoreSession()
      Using tx As New CoreTransaction()

        '---- Query the mappings.
        For Each map As PluginFile In PluginFile.List(pluginID, "translation")

          ' The version comes from the metadata root's version attribute and is Nothing when that
          ' attribute is absent.
          Dim doc As XDocument = map.GetMetadataXML()

          list.Add(New MappingDTO With {.ID = map.Id, _
            .Name = map.FileName, _
            .Type = map.SubType, _
            .Version = doc.Root.@version, _
            .CreatedBy = map.CreatedBy, _
            .CreatedDate = map.CreatedDate.Value.ToString("g")})

        Next

      End Using
    End Using

    '---- Sort by the translation type name, and then by the version.
    Dim sorted = list.OrderBy(Function(mapping) mapping.Type).ThenBy(Function(mapping) mapping.Version)

    '---- Create the response.
    Dim res As New MappingCollection(sorted)
    Return New ServiceResponse(Of MappingCollection)(res)

  End Function

  <ServiceOperation()> _
  Friend Overloads Function ListTemplates() As ServiceResponse(Of TemplateCollection) Implements IManageService.ListTemplates

    '---- Get the plugin ID.
    Dim pluginID As Guid = GetPlugin(False).PluginID.Value

    Dim list As New List(Of TemplateDTO)

    Using core As New CoreSession()
      Using tx As New CoreTransaction()

        '---- Query the templates.
        For Each temp As PluginFile In PluginFile.List(pluginID, "template")

          Dim doc As XDocument = temp.GetMetadataXML()

          list.Add(New TemplateDTO With {.ID = temp.Id, _
            .Name = temp.FileName, _
            .Type = temp.SubType, _
            .Version = doc.Root.@version, _
            .CreatedBy = temp.CreatedBy, _
            .CreatedDate = temp.CreatedDate.Value.ToString("g")})

        Next

      End Using
    End Using

    '---- Sort by the template type name.
    Dim sorted = list.OrderBy(Function(temp) temp.Type)

    '---- Create the response.
    Dim res As New TemplateCollection(sorted)
    Return New ServiceResponse(Of TemplateCollection)(res)

  End Function

  <ServiceOperation()> _
  Friend Overloads Function LoadOverrides() As ServiceResponse(Of OverridesDTO) Implements IManageService.LoadOverrides

    '---- Get the plugin ID.
    Dim pluginID As Guid = GetPlugin(False).PluginID.Value

    ' Returning inside the Using blocks still disposes the transaction and session.
    Using core As New CoreSession()
      Using tx As New CoreTransaction()

        '---- Query the content of the extension overrides file.
        Dim ovrFile = PluginFile.Load(pluginID, "overrides")

        '---- Create the response.
        Dim res As New OverridesDTO() With {.Content = ovrFile?.GetStringContent()}
        Return New ServiceResponse(Of OverridesDTO)(res)

      End Using
    End Using

  End Function

  <ServiceOperation()> _
  Friend Overloads Function SaveOverrides(ByVal req As OverridesDTO) As ServiceResponse Implements IManageService.SaveOverrides

    '---- Get the plugin ID.
    Dim pluginID As Guid = GetPlugin(False).PluginID.Value

    '---- Validate the overrides content.
    ValidateOverrides(req.Content)

    Using core As New CoreSession()
      Using tx As New CoreTransaction()

        '---- Query the mapping overrides file.
        Dim ovrFile = PluginFile.Load(pluginID, "overrides")

        If ovrFile Is Nothing Then
          '---- Create a new overrides file.
          ovrFile = New PluginFile(pluginID, "overrides.xml", "overrides", Nothing)
        End If

        '---- Save the updated overrides file.
        ovrFile.SetStringContent(req.Content)
        ovrFile.Persist()

      End Using
    End Using

    '---- Return the response.
    Return ServiceResponse.OK

  End Function

#End Region


#Region " Helper Methods "

  Private Shared Function GetVersion(ByVal e As XElement) As String

    '---- Get last part of element's value: "version X.X.X.X"
    Return e.Value.Trim().Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)(1).Trim()

  End Function

#End Region


#Region " Internal Methods "

  ''' <summary>
  ''' Writes the export to a uniquely named file in the export work folder and returns both that
  ''' server path and the name to show the user.
  ''' </summary>
  Friend Shared Function ExportFiles(fileIDs As ISet(Of Guid), fileType As String, zipPrefix As String) As ExportResponse
    Dim pluginID As Guid = GetPlugin(False).PluginID.Value

    '---- Prepare the export directory.
    Dim expPath As String = GetWorkDirectory(WorkFolders.Export)
    Directory.CreateDirectory(expPath)

    '---- Prepare the response.
    Dim res As New ExportResponse()
    ' The new GUID keeps concurrent exports from colliding; the extension is set later once the
    ' output kind is known.
    res.FilePath = IO.Path.Combine(expPath, Guid.NewGuid().ToString("D"))

    Using core = New CoreSession()
      Using tx = New CoreTransaction()

        Dim files = PluginFile.LoadFiles(pluginID, fileType, fileIDs)

        ' The message depends on how many IDs were asked for: none gives "No ... files found", one
        ' gives the singular, more give the plural.
        If files.Count = 0 Then
          If fileIDs.Count = 0 Then
            Throw New ServiceException(ServiceErrors.RecordNotFound, "No {0} files found.", fileType)
          ElseIf fileIDs.Count = 1 Then
            Throw New ServiceException(ServiceErrors.RecordNotFound, "Selected {0} file not found.", fileType)
          Else
            Throw New ServiceException(ServiceErrors.RecordNotFound, "Selected {0} files not found.", fileType)
          End If
        End If

        ' The branch follows the requested ID count, not the number found: an empty ID set with
        ' files found still produces a zip.
        If fileIDs.Count = 1 Then

          '---- Package the single file.
          Dim singleFile = files(0)
          Dim ext = IO.Path.GetExtension(singleFile.FileName)

          res.FileName = singleFile.FileName
          ' The export keeps the stored file's extension, so a single file downloads as itself
          ' instead of in an archive.
          res.FilePath = IO.Path.ChangeExtension(res.FilePath, ext)

          File.WriteAllBytes(res.FilePath, singleFile.GetContent())

        Else

          '---- Package a selection of multiple files.
          res.FileName = $"{zipPrefix}-{Date.Now:yyyy-MM-dd-hh-mm-ss-tt}.zip"
          res.FilePath = IO.Path.ChangeExtension(res.FilePath, ".zip")

          Using zipFile = New FileStream(res.FilePath, FileMode.Create)
            ' The archive is created with leaveOpen True, so the outer Using is what closes the
            ' FileStream, after the archive writes its central directory.
            Using archive As New ZipArchive(zipFile, ZipArchiveMode.Create, True)
              For Each file In files

                ' Each entry is named after the stored file name; disposing the entry stream
                ' finishes that entry before the next one is created.
                Using zipStream = archive.CreateEntry(file.FileName).Open()
                  Dim fileBytes = file.GetContent()
                  zipStream.Write(fileBytes, 0, fileBytes.Length)
                End Using
              Next
            End Using
          End Using
        End If
      End Using
    End Using

    Return res

  End Function

  Private Shared Sub ValidateOverrides(content As String)
    If Not String.IsNullOrWhiteSpace(content) Then
      Try
        Dim doc = XDocument.Parse(content, LoadOptions.SetLineInfo)
        Dim ovr = New MappingOverrides(doc)
        ovr.Validate(AddressOf ValidationHandler)
      Catch sex As ServiceException
        Throw
      Catch ex As Exception
        Throw New ServiceException(ServiceErrors.InvalidInput, ex.Message)
      End Try
    End If
  End Sub

  Private Shared Sub ValidationHandler(ByVal obj As Object, ByVal e As ValidationEventArgs)
    ' Throwing from the handler turns the first reported validation problem into an InvalidInput
    ' error tagged with its line number, which is available because the document was parsed with
    ' SetLineInfo.
    Throw New ServiceException(ServiceErrors.InvalidInput, e.Exception.Message).AddTag("Line", e.Exception.LineNumber)
  End Sub

#End Region

End Class
End Namespace
