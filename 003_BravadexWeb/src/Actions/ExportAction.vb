Imports Bravadex.Services
Imports Jade.Core.Extensions
Imports Jade.Server.Services
Imports Jade.Server.Services.Tasks
Imports ProspectDirector.Web.Plugins.Actions

Namespace Actions

    ''' <summary>
    ''' Exports the entity (parameter 0) into a workbook of the file type (parameter 1), and waits
    ''' for the export task to end.
    ''' </summary>
    Public Class ExportAction : Inherits ActionBase

        Public Overrides Function Execute(context As ActionContext) As ActionResult
            Dim req As New ExportRequest With {
                .EntityID = CInt(context.Resolve(If(Me.GetParameterValue(Of String)(0), "[[~/id]]"))),
                .FileType = Me.GetParameterValue(Of String)(1).ToEnum(Of WorkbookType)(True)}
            Dim task = ServiceHost.GetService(Of IWorkbookService)().ExportWorkbook(req).Data
            Return New ActionResult With {.Task = ServiceTask.GetStatus(task.Id, True)}
        End Function

    End Class

End Namespace
