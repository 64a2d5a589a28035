' Stand-in for the host platform's web layer (ProspectDirector.Web.Plugins and .Actions): the
' actions a page runs for a record, their editors, and the positional parameters the editors save
' for each action type, kept in memory with the host's records.
Imports System.Globalization
Imports Jade.Data
Imports Jade.Services.Tasks

Namespace ProspectDirector.Web.Plugins

    ''' <summary>
    ''' The page element whose action is edited; the stand-in keeps one action of each type.
    ''' </summary>
    Public Class TargetContext
    End Class

End Namespace

Namespace ProspectDirector.Web.Plugins.Actions

    ''' <summary>
    ''' One saved parameter of an action type: its value and its display label.
    ''' </summary>
    Public Class ActionParameter : Inherits PersistableBase(Of ActionParameter, Integer)

        Public Property ActionType As Type
        Public Property Index As Integer
        Public Property Value As Object
        Public Property Label As String

        Public Shared Function List(actionType As Type) As List(Of ActionParameter)
            Return All().Where(Function(x) x.ActionType Is actionType).OrderBy(Function(x) x.Index).ToList()
        End Function

        Friend Shared Function [Get](actionType As Type, index As Integer) As ActionParameter
            Dim p = List(actionType).FirstOrDefault(Function(x) x.Index = index)
            If p Is Nothing Then
                p = New ActionParameter With {.ActionType = actionType, .Index = index}
                p.Persist()
            End If
            Return p
        End Function

        ''' <summary>
        ''' The saved value as T; Nothing (T's default) when none is saved.
        ''' </summary>
        Friend Shared Function GetValue(Of T)(actionType As Type, index As Integer) As T
            Dim value = List(actionType).FirstOrDefault(Function(x) x.Index = index)?.Value
            If value Is Nothing Then Return Nothing
            Return CType(Convert.ChangeType(value, GetType(T), CultureInfo.InvariantCulture), T)
        End Function

    End Class

    ''' <summary>
    ''' An action the host runs for a record with the parameters its editor saved.
    ''' </summary>
    Public MustInherit Class ActionBase

        Public MustOverride Function Execute(context As ActionContext) As ActionResult

        Protected Function GetParameterValue(Of T)(index As Integer) As T
            Return ActionParameter.GetValue(Of T)(Me.GetType(), index)
        End Function

    End Class

    ''' <summary>
    ''' The record an action runs for, and the file the user uploaded, if any.
    ''' </summary>
    Public Class ActionContext

        Public Sub New(recordId As Integer, Optional filePath As String = Nothing)
            Me.RecordId = recordId
            Me.FilePath = filePath
        End Sub

        Public ReadOnly Property RecordId As Integer
        Public ReadOnly Property FilePath As String

        ''' <summary>
        ''' The text with its data tags replaced: [[~/id]] is the record's ID.
        ''' </summary>
        Public Function Resolve(text As String) As String
            Return text?.Replace("[[~/id]]", RecordId.ToString(CultureInfo.InvariantCulture))
        End Function

    End Class

    ''' <summary>
    ''' What an action hands back: a file to download, or a task that has ended; Refresh when the
    ''' action says whether the canvas refreshes.
    ''' </summary>
    Public Class ActionResult

        Public Property FileName As String
        Public Property FilePath As String
        Public Property Task As TaskStatusDTO
        Public Property Refresh As Boolean?

    End Class

    Public Class FeatureErrors : Inherits List(Of String)

        Public Sub CreateError(message As String)
            Add(message)
        End Sub

    End Class

    ''' <summary>
    ''' An editor of an action type's saved parameters.
    ''' </summary>
    Public MustInherit Class ActionFeature

        Protected Sub New(context As TargetContext, actionType As Type)
            Me.ActionType = actionType
        End Sub

        Public ReadOnly Property ActionType As Type
        Public ReadOnly Property Errors As New FeatureErrors

        Public Overridable Sub Load()
        End Sub

        Public Overridable Sub Save()
        End Sub

        ''' <summary>
        ''' The data the page hands the editors, such as the lists of list editors, by name.
        ''' </summary>
        Public Function GetInitializationData() As Dictionary(Of String, Object)
            Dim data As New Dictionary(Of String, Object)
            SetInitializationData(data)
            Return data
        End Function

        Protected Overridable Sub SetInitializationData(data As Dictionary(Of String, Object))
        End Sub

        Protected Function GetParameterValue(Of T)(index As Integer) As T
            Return ActionParameter.GetValue(Of T)(ActionType, index)
        End Function

        Protected Sub SetParameterValue(index As Integer, value As Object)
            ActionParameter.Get(ActionType, index).Value = value
        End Sub

        Protected Function GetParameterLabel(index As Integer) As String
            Return ActionParameter.List(ActionType).FirstOrDefault(Function(x) x.Index = index)?.Label
        End Function

        Protected Sub SetParameterLabel(index As Integer, label As String)
            ActionParameter.Get(ActionType, index).Label = label
        End Sub

    End Class

    Public MustInherit Class ActionFeature(Of TAction As ActionBase) : Inherits ActionFeature

        Protected Sub New(context As TargetContext)
            MyBase.New(context, GetType(TAction))
        End Sub

    End Class

End Namespace
