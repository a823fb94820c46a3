' Client-side proxy for IWorkbookService: each method wraps the same-named operation in a lambda
' and passes it to Invoke, inherited from ServiceClient(Of IWorkbookService), returning what
' Invoke yields. Because the class Implements the interface, any operation added to
' IWorkbookService must also get a method here.
Imports System.ServiceModel
Imports Jade.Services
Imports Jade.Services.Tasks

Public NotInheritable Class WorkbookServiceClient : Inherits ServiceClient(Of IWorkbookService) : Implements IWorkbookService

  ''' <summary>
  ''' req is captured by the lambda and passed on unchanged, with no checks on this side.
  ''' </summary>
  Public Function ImportWorkbook(req As ImportRequest) As ServiceResponse(Of TaskDTO) Implements IWorkbookService.ImportWorkbook
    Return Invoke(Of ServiceResponse(Of TaskDTO))(Function(service) service.ImportWorkbook(req))
  End Function


  Public Function ExportWorkbook(req As ExportRequest) As ServiceResponse(Of TaskDTO) Implements IWorkbookService.ExportWorkbook
    Return Invoke(Of ServiceResponse(Of TaskDTO))(Function(service) service.ExportWorkbook(req))
  End Function


  Public Function GetWorkbook(req As WorkbookRequest) As ServiceResponse(Of WorkbookDTO) Implements IWorkbookService.GetWorkbook
    Return Invoke(Of ServiceResponse(Of WorkbookDTO))(Function(service) service.GetWorkbook(req))
  End Function


  Public Function GetTemplate(fileType As String) As ServiceResponse(Of TemplateDTO) Implements IWorkbookService.GetTemplate
    Return Invoke(Of ServiceResponse(Of TemplateDTO))(Function(service) service.GetTemplate(fileType))
  End Function

End Class
