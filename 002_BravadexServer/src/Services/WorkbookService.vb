' Exposes the workbook service operations, each of which first resolves the current plugin's ID
' and scopes its work by it. Import and export hand the request to a task runner and return the
' task descriptor rather than a result. GetWorkbook looks up a stored workbook file inside a
' session and transaction and returns only its name and repository path. GetTemplate loads the
' plugin's template for a workbook type and copies its bytes to a new file under the work
' directory.
Imports Bravadex.Services
Imports Jade.Server.Services
Imports Jade.Services
Imports Jade.Services.Tasks
Imports Jade.Data
Imports ProspectDirector.Core.Plugins

Namespace Services

    Friend NotInheritable Class WorkbookService
        Inherits ServiceHost(Of IWorkbookService, WorkbookService)
        Implements IWorkbookService

#Region " Import/Export "

        <ServiceOperation()>
        Friend Function ImportWorkbook(req As ImportRequest) As ServiceResponse(Of TaskDTO) Implements IWorkbookService.ImportWorkbook
            ' Reading .Value requires the plugin to have an ID; a Nothing ID raises
            ' InvalidOperationException here.
            Dim pluginID As Guid? = BravadexServer.GetPlugin(True).PluginID

            ' Whatever RunImport returns is wrapped unchanged as the response payload.
            Dim task = ImportTask.RunImport(pluginID.Value, req)
            Return New ServiceResponse(Of TaskDTO)(task)
        End Function

        <ServiceOperation()>
        Friend Function ExportWorkbook(req As ExportRequest) As ServiceResponse(Of TaskDTO) Implements IWorkbookService.ExportWorkbook
            Dim pluginID As Guid? = BravadexServer.GetPlugin(True).PluginID

            Dim task = ExportTask.RunExport(pluginID.Value, req)

            Return New ServiceResponse(Of TaskDTO)(task)
        End Function

        <ServiceOperation()>
        Friend Function GetWorkbook(entID As Integer) As ServiceResponse(Of WorkbookDTO) Implements IWorkbookService.GetWorkbook
            Dim pluginID As Guid = BravadexServer.GetPlugin(True).PluginID.Value

            Using session As New CoreSession()

                Using tx As New CoreTransaction()

                    ' The lookup uses both the entity ID and the plugin ID, and a Nothing result
                    ' becomes an EntityDataNotFound fault.
                    Dim wb As EntityFile = EntityFile.Load(entID, pluginID)

                    If wb Is Nothing Then
                        Throw New ServiceException(ServiceFaultCode.EntityDataNotFound, "Workbook not found.")
                    End If

                    Return New ServiceResponse(Of WorkbookDTO)(New WorkbookDTO() With {.FileName = wb.FileName, .FilePath = wb.RepositoryPath})
                End Using

            End Using
        End Function

        <ServiceOperation()>
        Friend Function GetTemplate(type As WorkbookType) As ServiceResponse(Of TemplateDTO) Implements IWorkbookService.GetTemplate
            Dim pluginID As Guid = BravadexServer.GetPlugin(True).PluginID.Value

            Using session As New CoreSession()

                Using tx As New CoreTransaction()
                    ' The template is looked up under "template" and the enum member's name, which
                    ' ToString yields.
                    Dim template As PluginFile = PluginFile.Load(pluginID, "template", type.ToString())
                    If template Is Nothing Then
                        Throw New ServiceException(ServiceFaultCode.PluginFileNotFound, "Template not found.")
                    End If

                    Dim fileDir = IO.Path.Combine(BravadexServer.GetWorkDirectory(IWorkbookService.Error.InvalidWorkDirectory), "Templates")

                    ' A fresh GUID file name keeps calls from overwriting each other's copies; the
                    ' real name travels in FileName instead.
                    Dim filePath = IO.Path.Combine(fileDir, Guid.NewGuid().ToString())
                    ' CreateDirectory does nothing when the folder already exists, so running it
                    ' on every call is harmless.
                    IO.Directory.CreateDirectory(fileDir)

                    IO.File.WriteAllBytes(filePath, template.GetContent())

                    ' The copied file is left on disk, since nothing in this method deletes it.
                    Return New ServiceResponse(Of TemplateDTO)(New TemplateDTO() With {.FileName = template.FileName, .FilePath = filePath})
                End Using

            End Using
        End Function

#End Region


    End Class

End Namespace
