' Declares the WCF contract for importing, exporting and reading workbooks and for fetching a
' template by file type, under the same XML namespace as IManageService.
Imports System.ServiceModel
Imports Jade.Services
Imports Jade.Services.Tasks

''' <summary>
''' Defines operations for interacting with a workbook.
''' </summary>
<ServiceContract(namespace:="http://schemas.vendor.example/v5.3.0/services")>
Public Interface IWorkbookService

  ''' <summary>
  ''' Numbering starts at 1; 3 means TemplateNotFound here but InvalidOverrides in
  ''' IManageService.Error.
  ''' </summary>
  Enum [Error]
    PluginNotFound = 1
    PluginNotEnabled = 2
    TemplateNotFound = 3
    WorkbookNotFound = 4
    InvalidWorkDirectory = 5
  End Enum

  <OperationContract>
  Function ImportWorkbook(req As ImportRequest) As ServiceResponse(Of TaskDTO)

  <OperationContract>
  Function ExportWorkbook(req As ExportRequest) As ServiceResponse(Of TaskDTO)

  <OperationContract>
  Function GetWorkbook(req As WorkbookRequest) As ServiceResponse(Of WorkbookDTO)

  <OperationContract>
  Function GetTemplate(fileType As String) As ServiceResponse(Of TemplateDTO)

End Interface
