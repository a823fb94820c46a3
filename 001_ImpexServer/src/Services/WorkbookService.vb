' Exposes workbook import and export as service operations, plus lookups for a stored workbook and
' for a plugin's template. Every operation first resolves the current plugin's ID through
' ImpexServer.GetPlugin(True). The import and export actions pass that ID and the request to a
' task runner and return the resulting task. The queries open a core session and then a
' transaction, load a record by plugin ID, and throw a typed ServiceException when it is missing.
Imports Impex.Services
Imports Jade.Server.Services
Imports Jade.Services
Imports Jade.Services.Tasks
Imports Jade.Data
Imports ProspectDirector.Core.Plugins
Imports System.Runtime
Imports System.IO

Namespace Services
    
    Friend NotInheritable Class WorkbookService
        Inherits ServiceHost(Of IWorkbookService, WorkbookService)
        Implements IWorkbookService

        Public Sub New()

        End Sub

#Region "Actions"

        <ServiceOperation()> _
        Friend Function ImportWorkbook(ByVal req As ImportRequest) As ServiceResponse(Of TaskDTO) Implements IWorkbookService.ImportWorkbook

            Dim task As TaskDTO
            Dim pluginID = ImpexServer.GetPlugin(True).PluginID
            ' The TaskDTO from RunImport is wrapped unchanged; this method does no import work
            ' itself.
            task = ImportTask.RunImport(pluginID.Value, req)

            Return New ServiceResponse(Of TaskDTO)(task)

        End Function

        <ServiceOperation()> _
        Friend Function ExportWorkbook(ByVal req As ExportRequest) As ServiceResponse(Of TaskDTO) Implements IWorkbookService.ExportWorkbook

            Dim task As TaskDTO
            Dim pluginID = ImpexServer.GetPlugin(True).PluginID
            task = ExportTask.RunExport(pluginID.Value, req)

            Return New ServiceResponse(Of TaskDTO)(task)

        End Function

#End Region

#Region "Queries"

        <ServiceOperation()> _
        Friend Function GetWorkbook(ByVal req As WorkbookRequest) As ServiceResponse(Of WorkbookDTO) Implements IWorkbookService.GetWorkbook

            Dim pluginID = ImpexServer.GetPlugin(True).PluginID.Value
            Dim workbook As EntityFile
            Dim workbookDTO As WorkbookDTO
            ' The session is opened before the transaction, and the nested Using blocks dispose
            ' them in reverse order.
            Using coreSession As New CoreSession
                Using coreTransaction As New CoreTransaction
                    workbook = EntityFile.Load(req.EntityID, req.FileType, pluginID)
                    ' A missing record becomes the WorkbookNotFound error code, so callers can
                    ' tell it apart from other failures.
                    If workbook Is Nothing Then
                        Throw New ServiceException(IWorkbookService.Error.WorkbookNotFound, "Workbook not found.")
                    End If
                    ' Only the file's name and repository path are returned, not its contents.
                    workbookDTO = New WorkbookDTO With {.FileName = workbook.FileName, .FilePath = workbook.RepositoryPath}

                End Using
            End Using

            Return New ServiceResponse(Of WorkbookDTO)(workbookDTO)

        End Function

        <ServiceOperation()> _
        Friend Function GetTemplate(ByVal fileType As String) As ServiceResponse(Of TemplateDTO) Implements IWorkbookService.GetTemplate

            Dim pluginID = ImpexServer.GetPlugin(True).PluginID.Value
            Dim template As PluginFile
            Dim tempPath As String
            Dim templateDTO As TemplateDTO
            Using coreSession As New CoreSession
                Using coreTransaction As New CoreTransaction
                    template = PluginFile.Load(pluginID, "template", fileType)
                    If template Is Nothing Then
                        Throw New ServiceException(IWorkbookService.Error.TemplateNotFound, "Template not found.")
                    End If
                    Dim tempDir As String = Path.Combine(ImpexServer.GetWorkDirectory(IWorkbookService.Error.InvalidWorkDirectory), "Templates")
                    ' A GUID file name keeps concurrent requests for the same template from
                    ' overwriting each other's copy; the stored name travels separately in the
                    ' DTO.
                    tempPath = Path.Combine(tempDir, Guid.NewGuid.ToString)
                    ' CreateDirectory does nothing if the folder already exists, but WriteAllBytes
                    ' would fail if it were missing.
                    Directory.CreateDirectory(tempDir)
                    File.WriteAllBytes(tempPath, template.GetContent)
                    ' The returned path points to the copy in the work directory, which this
                    ' method does not delete.
                    templateDTO = New TemplateDTO With {.FileName = template.FileName, .FilePath = tempPath}

                End Using
            End Using

            Return New ServiceResponse(Of TemplateDTO)(templateDTO)

        End Function

#End Region

    End Class

End Namespace
