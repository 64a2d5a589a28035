Imports ProspectDirector.Web.Plugins

Namespace Features

    ''' <summary>
    ''' Editor for a template download action. The file type is stored at ImportFeature's index 1,
    ''' so DownloadTemplateAction reads it there.
    ''' </summary>
    Public Class DownloadTemplateFeature : Inherits ProspectDirector.Web.Plugins.Actions.ActionFeature(Of Bravadex.Web.Actions.DownloadTemplateAction)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' ListEditor draws its choices from the "fileTypes" entry that SetInitializationData adds.
        ''' </summary>
        <Editors.Modifiers.Order(1)>
        <Editors.Modifiers.Category("Data")>
        <Editors.Modifiers.Label("File Type", "The type of workbook whose template is downloaded.")>
        <Editors.Modifiers.Required>
        <Editors.ListEditor("fileTypes")>
        Public Property FileType As String

        Public Overrides Sub Load()
            ' Reads slot 1, the slot DownloadTemplateAction parses into a WorkbookType; slot 0 is
            ' left untouched.
            Me.FileType = Me.GetParameterValue(Of String)(1)
        End Sub

        Public Overrides Sub Save()
            Me.SetParameterValue(1, Me.FileType)
        End Sub

        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            MyBase.SetInitializationData(data)
            ' Reuses ExportFeature's list so both editors offer the same WorkbookType names; Add
            ' throws if the base already added a "fileTypes" key.
            data.Add("fileTypes", ExportFeature.FileTypes())
        End Sub

    End Class

End Namespace
