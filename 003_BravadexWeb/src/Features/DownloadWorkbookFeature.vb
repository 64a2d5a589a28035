Imports ProspectDirector.Web.Plugins

Namespace Features

    ''' <summary>
    ''' Editor for a workbook download action. The entity ID is stored at ImportFeature's index 0,
    ''' so DownloadWorkbookAction reads it there.
    ''' </summary>
    Public Class DownloadWorkbookFeature : Inherits ProspectDirector.Web.Plugins.Actions.ActionFeature(Of Bravadex.Web.Actions.DownloadWorkbookAction)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        <Editors.Modifiers.Order(1)>
        <Editors.Modifiers.Category("Data")>
        <Editors.Modifiers.Label("Entity ID", "The ID of the entity whose imported workbook is downloaded. Supports data tags (e.g., [[~/id]]).")>
        <Editors.Modifiers.Required>
        <Editors.StringEditor>
        Public Property EntityId As String

        Public Overrides Sub Load()
            Me.EntityId = If(Me.GetParameterValue(Of String)(0), "[[~/id]]")
        End Sub

        Public Overrides Sub Save()
            Me.SetParameterValue(0, Me.EntityId)
        End Sub

    End Class

End Namespace
