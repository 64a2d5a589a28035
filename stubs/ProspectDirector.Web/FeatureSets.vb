' Stand-in for the host platform's web layer (ProspectDirector.Web.UI.FeatureSets): the feature
' sets a plug-in registers, one per action type, with their modules and groups of editors.
Namespace ProspectDirector.Web.UI.FeatureSets

    Public MustInherit Class FeatureSetRegistrar

        Public MustOverride Sub Register()

    End Class

    Public NotInheritable Class Configuration

        Public Shared ReadOnly Property Current As New Configuration

        ''' <summary>
        ''' The registered sets by action type; registering a type again replaces its set.
        ''' </summary>
        Public ReadOnly Property FeatureSets As New Dictionary(Of Type, FeatureSet)

        Public Function RegisterFeatureSet(Of TAction)(options As Object) As FeatureSet
            Dim featureSet As New FeatureSet(GetType(TAction))
            FeatureSets(GetType(TAction)) = featureSet
            Return featureSet
        End Function

    End Class

    Public Class FeatureSet

        Public Sub New(actionType As Type)
            Me.ActionType = actionType
        End Sub

        Public ReadOnly Property ActionType As Type
        Public ReadOnly Property Modules As New List(Of Object)
        Public ReadOnly Property Groups As New List(Of FeatureGroup)

        Public Function RegisterGroup(id As String, name As String, assembler As MicroEditorAssembler) As FeatureGroup
            Dim group As New FeatureGroup With {.Id = id, .Name = name}
            Groups.Add(group)
            Return group
        End Function

    End Class

    Public Class FeatureGroup

        Public Property Id As String
        Public Property Name As String
        Public ReadOnly Property Features As New List(Of Type)

        Public Sub RegisterFeature(Of T)()
            Features.Add(GetType(T))
        End Sub

    End Class

    ''' <summary>
    ''' Lays a group's editors out as small property editors.
    ''' </summary>
    Public Class MicroEditorAssembler
    End Class

End Namespace

Namespace ProspectDirector.Web.UI.FeatureSets.Modules

    ''' <summary>
    ''' The order in which the editors' categories are shown.
    ''' </summary>
    Public Class CategoryOrder

        Public Sub New(ParamArray names() As String)
            Me.Names = names
        End Sub

        Public ReadOnly Property Names As String()

    End Class

End Namespace
