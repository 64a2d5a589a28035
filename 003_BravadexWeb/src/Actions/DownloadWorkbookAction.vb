Imports Bravadex.Services
Imports Jade.Server.Services
Imports ProspectDirector.Web.Plugins.Actions

Namespace Actions

    ''' <summary>
    ''' Hands back the workbook last imported into the entity (parameter 0) for download.
    ''' </summary>
    Public Class DownloadWorkbookAction : Inherits ActionBase

        Public Overrides Function Execute(context As ActionContext) As ActionResult
            Dim entID = CInt(context.Resolve(If(Me.GetParameterValue(Of String)(0), "[[~/id]]")))
            Dim workbook = ServiceHost.GetService(Of IWorkbookService)().GetWorkbook(entID).Data
            Return New ActionResult With {.FileName = workbook.FileName, .FilePath = workbook.FilePath}
        End Function

    End Class

End Namespace
