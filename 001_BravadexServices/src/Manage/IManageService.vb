' Declares a WCF contract for managing mappings, templates and overrides. Exports take an
' ExportRequest and return an ExportResponse, while imports take a PackageDTO and return a
' TaskDTO. Listing and loading take no arguments, and saving overrides returns a bare
' ServiceResponse.
Imports Jade.Services
Imports Jade.Services.Contracts
Imports Jade.Services.Tasks

Imports System.ServiceModel

Namespace Manage
   <ServiceContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
   Public Interface IManageService
       <OperationContract()> Function ExportMappings(req As ExportRequest) As ServiceResponse(Of ExportResponse)
       <OperationContract()> Function ExportTemplates(req As ExportRequest) As ServiceResponse(Of ExportResponse)

       <OperationContract()> Function ImportMappings(req As PackageDTO) As ServiceResponse(Of TaskDTO)
       <OperationContract()> Function ImportTemplates(req As PackageDTO) As ServiceResponse(Of TaskDTO)

       <OperationContract()> Function ListMappings() As ServiceResponse(Of MappingCollection)
       <OperationContract()> Function ListTemplates() As ServiceResponse(Of TemplateCollection)

       <OperationContract()> Function LoadOverrides() As ServiceResponse(Of OverridesDTO)
       <OperationContract()> Function SaveOverrides(req As OverridesDTO) As ServiceResponse

       ''' <summary>
       ''' Codes 1 and 2 match the workbook service's Error enum, but from 3 on the same number
       ''' means a different error, so a code must be read against the contract that raised it.
       ''' </summary>
       Enum [Error]
           PluginNotFound = 1
           PluginNotEnabled = 2
           InvalidOverrides = 3
           InvalidWorkDirectory = 4
           FilesNotFound = 5
       End Enum
   End Interface
End Namespace
