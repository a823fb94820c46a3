' Declares the WCF contract for administering mappings, templates and user overrides. Exports take
' an ExportRequest and return an ExportResponse, imports take a PackageDTO and return a TaskDTO,
' listings take no arguments, and every result is wrapped in ServiceResponse.
Imports System.ServiceModel
Imports Jade.Services
Imports Jade.Services.Tasks

Namespace Manage

  ''' <summary>
  ''' Defines operations for administrators to manage mappings, 
  ''' templates, and user overrides for the Impex system.
  ''' </summary>
  <ServiceContract(namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IManageService

    ''' <summary>
    ''' Codes are explicit and start at 1, so 0 names no member; they differ from
    ''' IWorkbookService.Error, where InvalidWorkDirectory is 5, not 4.
    ''' </summary>
    Enum [Error]
      PluginNotFound = 1
      PluginNotEnabled = 2
      InvalidOverrides = 3
      InvalidWorkDirectory = 4
      FilesNotFound = 5
    End Enum

    <OperationContract>
    Function ExportMappings(req As ExportRequest) As ServiceResponse(Of ExportResponse)

    <OperationContract>
    Function ExportTemplates(req As ExportRequest) As ServiceResponse(Of ExportResponse)

    <OperationContract>
    Function ImportMappings(req As PackageDTO) As ServiceResponse(Of TaskDTO)

    <OperationContract>
    Function ImportTemplates(req As PackageDTO) As ServiceResponse(Of TaskDTO)

    <OperationContract>
    Function ListMappings() As ServiceResponse(Of MappingCollection)

    <OperationContract>
    Function ListTemplates() As ServiceResponse(Of TemplateCollection)

    <OperationContract>
    Function LoadOverrides() As ServiceResponse(Of OverridesDTO)

    <OperationContract>
    Function SaveOverrides(req As OverridesDTO) As ServiceResponse

  End Interface

End Namespace
