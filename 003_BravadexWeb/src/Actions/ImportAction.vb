Imports Bravadex.Services
Imports Jade.Core.Extensions
Imports Jade.Server.Services
Imports Jade.Server.Services.Tasks
Imports ProspectDirector.Web.Plugins.Actions

Namespace Actions

    ''' <summary>
    ''' Imports the uploaded workbook with the settings ImportFeature saved as parameters 0 to 5,
    ''' and waits for the import task to end.
    ''' </summary>
    Public Class ImportAction : Inherits ActionBase

        Public Overrides Function Execute(context As ActionContext) As ActionResult
            Dim req As New ImportRequest With {
                .EntityID = CInt(context.Resolve(If(Me.GetParameterValue(Of String)(0), "[[~/id]]"))),
                .FileType = Me.GetParameterValue(Of String)(1).ToEnum(Of WorkbookType)(True),
                .FilePath = context.FilePath,
                .FileName = IO.Path.GetFileName(context.FilePath),
                .FolderID = Me.GetParameterValue(Of String)(2),
                .DocumentTypeID = Me.GetParameterValue(Of String)(3)}
            ' Parameter 4 holds the rule set ID as text; empty runs no script.
            Dim script = Me.GetParameterValue(Of String)(4)
            If Not String.IsNullOrWhiteSpace(script) Then req.ScriptID = CInt(script)
            Dim task = ServiceHost.GetService(Of IWorkbookService)().ImportWorkbook(req).Data
            Return New ActionResult With {.Task = ServiceTask.GetStatus(task.Id, True), .Refresh = Me.GetParameterValue(Of Boolean)(5)}
        End Function

    End Class

End Namespace
