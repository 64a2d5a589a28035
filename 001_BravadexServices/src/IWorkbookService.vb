' Defines a WCF service contract for workbooks. Import and export each return a TaskDTO wrapped in
' ServiceResponse, while the lookups fetch a workbook by entID or a template by WorkbookType.
Imports System.ServiceModel

Imports Jade.Services
Imports Jade.Services.Contracts
Imports Jade.Services.Tasks

<ServiceContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
Public Interface IWorkbookService
    <OperationContract()> _
     Function ImportWorkbook(req As ImportRequest) As ServiceResponse(Of TaskDTO)
     <OperationContract()> _
     Function ExportWorkbook(req As ExportRequest) As ServiceResponse(Of TaskDTO)

   <OperationContract()> _
   Function GetWorkbook(entID As Integer) As ServiceResponse(Of WorkbookDTO)

   <OperationContract()> _
   Function GetTemplate(type As WorkbookType) As ServiceResponse(Of TemplateDTO)

   ''' <summary>
   ''' Each error code is set explicitly and starts at 1, so reordering the members leaves the
   ''' numbers clients see unchanged.
   ''' </summary>
   Enum [Error]
      PluginNotFound = 1
      PluginNotEnabled = 2
      TemplateNotFound = 3
      WorkbookNotFound = 4
      InvalidWorkDirectory = 5
   End Enum
End Interface
