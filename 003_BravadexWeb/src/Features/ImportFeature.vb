' Defines the editor for the import action's settings by mapping six positional action parameters
' to typed properties. Load reads parameters 0 to 5 into the properties and fetches the
' rule-script view state id from the view service. Save writes them back to the same indices, so
' the two methods must keep the same index order. Attribute modifiers set each property's order,
' category, label and editor. SetInitializationData supplies the workbook-type list that the
' FileType editor looks up by key.
Imports ProspectDirector.Web.Plugins
Imports ProspectDirector.Web.UI.FeatureSets
Imports Jade.Services
Imports ProspectDirector.Services.Views
Imports Bravadex.Services

Namespace Features

    Public Class ImportFeature : Inherits ProspectDirector.Web.Plugins.Actions.ActionFeature(Of Bravadex.Web.Actions.ImportAction)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        <Editors.Modifiers.Order(1)>
        <Editors.Modifiers.Category("Data")>
        <Editors.Modifiers.Label("Entity ID", "The ID of the entity that is the target of the import. Supports data tags (e.g., [[~/id]]).")>
        <Editors.Modifiers.Required>
        <Editors.StringEditor>
        Public Property EntityId As String

        <Editors.Modifiers.Order(2)>
        <Editors.Modifiers.Category("Data")>
        <Editors.Modifiers.Label("File Type", "The type of workbook being imported.")>
        <Editors.Modifiers.Required>
        <Editors.ListEditor("fileTypes")>
        Public Property FileType As String

        <Editors.Modifiers.Order(3)>
        <Editors.StringEditor>
        <Editors.Modifiers.Label("Folder ID", "The Custom ID of the folder into which a copy of the imported file will be stored. If no value is provided a copy will not be made.")>
        <Editors.Modifiers.Category("Storage")>
        Public Property FolderId As String

        <Editors.Modifiers.Order(4)>
        <Editors.Modifiers.Category("Storage")>
        <Editors.Modifiers.Label("Document Type", "The Custom ID of the Document Type to assign to the copied import file. If no value is provided the default document type will be assigned.")>
        <Editors.StringEditor>
        Public Property DocumentType As String

        <Editors.Modifiers.Order(5)>
        <Editors.Modifiers.Category("Behavior")>
        <Editors.Modifiers.Label("Script Name", "The name of the rule script to be executed after the workbook is imported.")>
        <Editors.RuleScriptSelectorEditor("RuleScriptViewStateId", "RuleScriptName")>
        Public Property RuleScript As String

        ''' <summary>
        ''' This property has no editor attribute of its own; the RuleScript selector attribute
        ''' names it and RuleScriptViewStateId as its companion properties.
        ''' </summary>
        Public Property RuleScriptName As String

        Public Property RuleScriptViewStateId As String

        <Editors.Modifiers.Order(6)>
        <Editors.Modifiers.Category("Behavior")>
        <Editors.Modifiers.Label("Refresh", "Set to true if the canvas should be refreshed after the import completes.")>
        <Editors.BooleanEditor()>
        Public Property Refresh As Boolean

        Public Overrides Sub Load()

            ' The If operator returns the default data tag only when parameter 0 is Nothing, so an
            ' empty string is kept as it is.
            Me.EntityId = If(Me.GetParameterValue(Of String)(0), "[[~/id]]")
            Me.FileType = Me.GetParameterValue(Of String)(1)
            Me.FolderId = Me.GetParameterValue(Of String)(2)
            Me.DocumentType = Me.GetParameterValue(Of String)(3)
            Me.RuleScript = Me.GetParameterValue(Of String)(4)
            Me.RuleScriptName = Me.GetParameterLabel(4)
            ' This value is fetched from the view service on each Load and is never written by
            ' Save, so it is not part of the stored parameters.
            Me.RuleScriptViewStateId = Me.GetViewStateId()
            Me.Refresh = Me.GetParameterValue(Of Boolean)(5)

        End Sub

        Public Overrides Sub Save()

            Me.SetParameterValue(0, Me.EntityId)
            Me.SetParameterValue(1, Me.FileType)
            Me.SetParameterValue(2, Me.FolderId)
            Me.SetParameterValue(3, Me.DocumentType)
            Me.SetParameterValue(4, Me.RuleScript)
            ' The name is saved as the label of parameter 4, which lets Load restore it with
            ' GetParameterLabel.
            Me.SetParameterLabel(4, Me.RuleScriptName)
            Me.SetParameterValue(5, Me.Refresh)

        End Sub

        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            MyBase.SetInitializationData(data)

            Dim listEditor As New Editors.EditorList
            ' Each item shows the short code and stores the WorkbookType member's name; for
            ' example, "MZM" stores WorkbookType.MZM.ToString.
            listEditor.Add(New Editors.EditorListItem("MMRA", WorkbookType.MMRA.ToString))
            listEditor.Add(New Editors.EditorListItem("MZM", WorkbookType.MZM.ToString))
            listEditor.Add(New Editors.EditorListItem("URA", WorkbookType.URA.ToString))
            ' The "fileTypes" key must match the ListEditor attribute on FileType, or the editor
            ' finds no list.
            data.Add("fileTypes", listEditor)

        End Sub

        Private Function GetViewStateId() As String
            Dim client As IViewService = New ViewServiceClient()
            Dim response = client.GetViewStateID("RuleScripts")
            ' On error the message is added to Errors, and response.Data is still returned to
            ' Load.
            If response.HasError Then Me.Errors.CreateError(response.Error)
            Return response.Data
        End Function

    End Class

End Namespace
