Imports ProspectDirector.Web.Plugins
Imports Bravadex.Services

Namespace Features

    ''' <summary>
    ''' Editor for an export action. Settings are stored at ImportFeature's indexes 0 and 1, so
    ''' ExportAction reads them there.
    ''' </summary>
    Public Class ExportFeature : Inherits ProspectDirector.Web.Plugins.Actions.ActionFeature(Of Bravadex.Web.Actions.ExportAction)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Kept as text so data tags such as [[~/id]] survive until ExportAction resolves them at
        ''' run time.
        ''' </summary>
        <Editors.Modifiers.Order(1)>
        <Editors.Modifiers.Category("Data")>
        <Editors.Modifiers.Label("Entity ID", "The ID of the entity to export. Supports data tags (e.g., [[~/id]]).")>
        <Editors.Modifiers.Required>
        <Editors.StringEditor>
        Public Property EntityId As String

        <Editors.Modifiers.Order(2)>
        <Editors.Modifiers.Category("Data")>
        <Editors.Modifiers.Label("File Type", "The type of workbook to export into.")>
        <Editors.Modifiers.Required>
        <Editors.ListEditor("fileTypes")>
        Public Property FileType As String

        Public Overrides Sub Load()
            ' An unset slot 0 falls back to [[~/id]], the same default ExportAction applies, so
            ' the editor shows what will run.
            Me.EntityId = If(Me.GetParameterValue(Of String)(0), "[[~/id]]")
            Me.FileType = Me.GetParameterValue(Of String)(1)
        End Sub

        Public Overrides Sub Save()
            ' The slot order must match what ExportAction reads: 0 for the entity and 1 for the
            ' file type.
            Me.SetParameterValue(0, Me.EntityId)
            Me.SetParameterValue(1, Me.FileType)
        End Sub

        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            MyBase.SetInitializationData(data)
            ' Supplies the choices that the ListEditor on FileType looks up by the "fileTypes"
            ' key.
            data.Add("fileTypes", FileTypes())
        End Sub

        ''' <summary>
        ''' The same "fileTypes" list as ImportFeature's: WorkbookType names.
        ''' </summary>
        Friend Shared Function FileTypes() As Editors.EditorList
            Dim listEditor As New Editors.EditorList
            ' The same name is passed for both arguments, so the stored value is the enum name
            ' itself, which ExportAction turns back into a WorkbookType with ToEnum.
            For Each name In [Enum].GetNames(GetType(WorkbookType))
                listEditor.Add(New Editors.EditorListItem(name, name))
            Next
            Return listEditor
        End Function

    End Class

End Namespace
