Imports Bravadex.Services
Imports Jade.Core.Extensions
Imports Jade.Server.Services
Imports ProspectDirector.Web.Plugins.Actions

Namespace Actions

    ''' <summary>
    ''' Hands back the template of the file type (parameter 1, as in ImportFeature) for download.
    ''' </summary>
    Public Class DownloadTemplateAction : Inherits ActionBase

        Public Overrides Function Execute(context As ActionContext) As ActionResult
            Dim type = Me.GetParameterValue(Of String)(1).ToEnum(Of WorkbookType)(True)
            Dim template = ServiceHost.GetService(Of IWorkbookService)().GetTemplate(type).Data
            Return New ActionResult With {.FileName = template.FileName, .FilePath = template.FilePath}
        End Function

    End Class

End Namespace
