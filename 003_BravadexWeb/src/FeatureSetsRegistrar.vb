' Registers the editor feature sets for four actions: template download, workbook download, export
' and import. Each set gets a category-order module and one "general" group, built with
' MicroEditorAssembler, that holds the single feature editing that action. Only the import set
' adds a third category, "Storage", placed between "Data" and "Behavior".
Imports Bravadex.Web.Actions
Imports Bravadex.Web.Features
Imports ProspectDirector.Web.UI.FeatureSets
Imports ProspectDirector.Web.UI.FeatureSets.Modules

Public Class FeatureSetsRegistrar : Inherits FeatureSetRegistrar

    Public Overrides Sub Register()

        With Configuration.Current.RegisterFeatureSet(Of DownloadTemplateAction)(Nothing)
            .Modules.Add(New CategoryOrder("Data", "Behavior"))
            With .RegisterGroup("general", "General", New MicroEditorAssembler())
                .RegisterFeature(Of DownloadTemplateFeature)()
            End With
        End With

        With Configuration.Current.RegisterFeatureSet(Of DownloadWorkbookAction)(Nothing)
            .Modules.Add(New CategoryOrder("Data", "Behavior"))
            With .RegisterGroup("general", "General", New MicroEditorAssembler())
                .RegisterFeature(Of DownloadWorkbookFeature)()
            End With
        End With

        With Configuration.Current.RegisterFeatureSet(Of ExportAction)(Nothing)
            .Modules.Add(New CategoryOrder("Data", "Behavior"))
            With .RegisterGroup("general", "General", New MicroEditorAssembler())
                .RegisterFeature(Of ExportFeature)()
            End With
        End With

        With Configuration.Current.RegisterFeatureSet(Of ImportAction)(Nothing)
            ' Storage is listed here because ImportFeature places FolderId and DocumentType in
            ' that category, while the other three sets order only Data and Behavior.
            .Modules.Add(New CategoryOrder("Data", "Storage", "Behavior"))
            With .RegisterGroup("general", "General", New MicroEditorAssembler())
                .RegisterFeature(Of ImportFeature)()
            End With
        End With

    End Sub

End Class
