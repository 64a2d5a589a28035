' Stand-in for the host platform's rules (ProspectDirector.Core.Rules and .Services.Rules): a rule
' set is a few plain statements kept in the host's records -- set a field, add an alert, add an
' error, ask for a rollback -- run against one entity.
Imports Jade.Data
Imports ProspectDirector.Core.Extensions

Namespace ProspectDirector.Core.Rules

    Public Class RuleSet : Inherits PersistableBase(Of RuleSet, Integer)

        Public Property ScriptName As String
        ''' <summary>
        ''' set (ext, col and the value as text), alert, error and rollback elements, run in order.
        ''' </summary>
        Public Property Statements As New List(Of XElement)

        Public Sub Execute(ctx As EntityContext)
            ctx.EventName = ScriptName
            For Each s In Statements
                Select Case s.Name.LocalName
                    Case "set"
                        ctx.SetField(s.@ext, s.@col, s.Value)
                    Case "alert"
                        ctx.Alerts.Add(s.Value)
                    Case "error"
                        ctx.Errors.Add(s.Value)
                    Case "rollback"
                        ctx.Prompt = New Prompt With {.Text = s.Value, .Rollback = True}
                    Case Else
                        Throw New NotSupportedException("Unknown rule statement: " & s.Name.LocalName)
                End Select
            Next
        End Sub

    End Class

    Public NotInheritable Class RuleSetCache

        Public Shared ReadOnly Property Instance As New RuleSetCache

        Public Function GetRuleSet(id As Integer) As RuleSet
            Dim rules = RuleSet.Load(id)
            If rules Is Nothing Then Throw New KeyNotFoundException("Rule set not found: " & id)
            Return rules
        End Function

    End Class

    Public Class Prompt
        Public Property Text As String
        Public Property Rollback As Boolean
    End Class

    Public Class EntityContextArgs

        Public Sub New(task As Object, isAsync As Boolean, isPreview As Boolean)
            Me.Task = task
        End Sub

        Public ReadOnly Property Task As Object
        Public Property EntityID As Integer

    End Class

    ''' <summary>
    ''' What the rules of one run see and change of their entity; the changes are stored by Flush.
    ''' </summary>
    Public Class EntityContext

        Private ReadOnly Session As New ExtensionSession
        Private ReadOnly Entity As EntityBase

        Public Sub New(args As EntityContextArgs)
            Entity = EntityBase.Load(args.EntityID)
        End Sub

        Public Property EventName As String
        Public Property Prompt As Prompt
        Public ReadOnly Property Values As New Dictionary(Of String, Object)
        Public ReadOnly Property Errors As New List(Of String)
        Public ReadOnly Property Alerts As New List(Of String)

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return Errors.Count > 0
            End Get
        End Property

        Public ReadOnly Property HasAlerts As Boolean
            Get
                Return Alerts.Count > 0
            End Get
        End Property

        Public Function GetTargetEntity() As EntityBase
            Return Entity
        End Function

        Public Function GetPrompt() As Prompt
            Return Prompt
        End Function

        Public Function GetRedirect() As String
            Return Nothing
        End Function

        Friend Sub SetField(extID As String, colID As String, text As String)
            Dim ext = Extension.Load(extID)
            Dim col = ext?.Columns.FirstOrDefault(Function(x) String.Equals(x.CustomId, colID, StringComparison.OrdinalIgnoreCase))
            If col Is Nothing Then Throw New KeyNotFoundException(String.Format("Field not found: {0}.{1}", extID, colID))
            Dim value = If(String.IsNullOrEmpty(text), Nothing, col.ParseValue(text))
            Session.GetDAL(Entity.Id, 0).GetDAO(ext).SetObject(col.Id, value)
            Values(extID & "." & colID) = value
        End Sub

        Public Sub Flush()
            Session.Flush()
        End Sub

    End Class

    Public Class EntityChange
        Public Property Field As String
        Public Property OldValue As Object
        Public Property NewValue As Object
    End Class

    ''' <summary>
    ''' A snapshot of an entity's extension values, to tell what changed since.
    ''' </summary>
    Public Class EntityState

        Private ReadOnly Entity As EntityBase
        Private ReadOnly Before As Dictionary(Of String, Object)

        Public Sub New(entity As EntityBase)
            Me.Entity = entity
            Before = Snapshot()
        End Sub

        Private Function Snapshot() As Dictionary(Of String, Object)
            Dim values As New Dictionary(Of String, Object)
            For Each row In ExtensionRow.All().Where(Function(x) x.EntityId = Entity.Id)
                Dim ext = Extension.Load(row.ExtensionId)
                For Each col In ext.Columns
                    Dim value As Object = Nothing
                    row.Values.TryGetValue(col.Id, value)
                    values(String.Format("{0}.{1}[{2}]", ext.CustomId, col.CustomId, row.Id)) = value
                Next
            Next
            Return values
        End Function

        Public Function GetChanges() As List(Of EntityChange)
            Dim changes As New List(Of EntityChange)
            For Each pair In Snapshot()
                Dim old As Object = Nothing
                Before.TryGetValue(pair.Key, old)
                If Not Equals(old, pair.Value) Then
                    changes.Add(New EntityChange With {.Field = pair.Key, .OldValue = old, .NewValue = pair.Value})
                End If
            Next
            Return changes
        End Function

    End Class

End Namespace

Namespace ProspectDirector.Services.Rules

    Public Class ContextValueCollection : Inherits Dictionary(Of String, Object)
        Public Sub New(values As IDictionary(Of String, Object))
            MyBase.New(values)
        End Sub
    End Class

    Public Class ScriptErrors : Inherits List(Of String)
        Public Sub New(items As IEnumerable(Of String))
            MyBase.New(items)
        End Sub
    End Class

    Public Class ScriptAlerts : Inherits List(Of String)
        Public Sub New(items As IEnumerable(Of String))
            MyBase.New(items)
        End Sub
    End Class

    Public Class ScriptResponse
        Public Property EventName As String
        Public Property Context As ContextValueCollection
        Public Property Prompt As ProspectDirector.Core.Rules.Prompt
        Public Property Redirect As String
        Public Property ScriptErrors As ScriptErrors
        Public Property ScriptAlerts As ScriptAlerts
        Public Property EntityChanges As List(Of ProspectDirector.Core.Rules.EntityChange)
    End Class

End Namespace
