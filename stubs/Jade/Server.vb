' Stand-in for the host framework's service hosting (Jade.Server.Services): the services a plug-in
' offers, found in its assembly and called in the same process, and the background tasks they
' start.
Imports System.Reflection
Imports System.Text.Json
Imports Jade.Logging
Imports Jade.Services.Tasks

Namespace Jade.Server.Services

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class ServiceOperationAttribute : Inherits Attribute
    End Class

    Public MustInherit Class ServiceHost

        Private Shared ReadOnly Services As New Dictionary(Of Type, Object)

        Protected MustOverride ReadOnly Property ContractType As Type

        ''' <summary>
        ''' Offers every service of the assembly under its contract.
        ''' </summary>
        Public Shared Sub Register(assem As Assembly)
            For Each t In assem.GetTypes().Where(Function(x) Not x.IsAbstract AndAlso GetType(ServiceHost).IsAssignableFrom(x))
                Dim service = CType(Activator.CreateInstance(t, True), ServiceHost)
                SyncLock Services
                    Services(service.ContractType) = service
                End SyncLock
            Next
        End Sub

        ''' <summary>
        ''' The service offered under the contract, or Nothing.
        ''' </summary>
        Public Shared Function GetService(Of TContract As Class)() As TContract
            Dim service As Object = Nothing
            SyncLock Services
                Services.TryGetValue(GetType(TContract), service)
            End SyncLock
            Return TryCast(service, TContract)
        End Function

    End Class

    Public MustInherit Class ServiceHost(Of TContract, TService)
        Inherits ServiceHost

        Protected Overrides ReadOnly Property ContractType As Type
            Get
                Return GetType(TContract)
            End Get
        End Property

    End Class

End Namespace

Namespace Jade.Server.Services.Tasks

    ''' <summary>
    ''' A unit of work run in the background; callers follow it through its status, read by its Id.
    ''' </summary>
    Public MustInherit Class ServiceTask

        Private Shared ReadOnly Tasks As New Dictionary(Of String, ServiceTask)
        Private Shared ReadOnly SyncLocks As New Dictionary(Of String, Object)

        Private ReadOnly Messages As New List(Of TaskMessageDTO)
        Private Work As Threading.Tasks.Task
        Private Steps As Integer
        Private [Step] As Integer
        Private Action As String

        Protected ReadOnly Log As ILog

        Protected Sub New()
            Id = Guid.NewGuid().ToString()
            Log = LogManager.GetLogger(Me.GetType())
        End Sub

        Public ReadOnly Property Id As String

        Protected Property Failed As Boolean

        ''' <summary>
        ''' Tasks with the same sync ID run one after another.
        ''' </summary>
        Protected Overridable ReadOnly Property SyncTaskID As String
            Get
                Return TaskType.FullName
            End Get
        End Property

        Protected Overridable ReadOnly Property TaskType As Type
            Get
                Return Me.GetType()
            End Get
        End Property

        Protected Sub RunTask(callback As Action(Of Object), state As Object)
            Dim gate As Object = Nothing
            SyncLock SyncLocks
                If Not SyncLocks.TryGetValue(SyncTaskID, gate) Then
                    gate = New Object
                    SyncLocks(SyncTaskID) = gate
                End If
            End SyncLock
            SyncLock Tasks
                Tasks(Id) = Me
            End SyncLock
            Work = Threading.Tasks.Task.Run(
                Sub()
                    SyncLock gate
                        Try
                            callback(state)
                        Catch ex As Exception
                            ' An exception the task did not handle fails it with its message.
                            AddError(ex.Message)
                            Failed = True
                        End Try
                    End SyncLock
                End Sub)
        End Sub

        ''' <summary>
        ''' The status of the task with this Id, or Nothing; with wait, once the task has ended.
        ''' </summary>
        Public Shared Function GetStatus(id As String, Optional wait As Boolean = False) As TaskStatusDTO
            Dim task As ServiceTask = Nothing
            SyncLock Tasks
                If Not Tasks.TryGetValue(id, task) Then Return Nothing
            End SyncLock
            If wait Then task.Work.Wait()
            Return task.GetStatus()
        End Function

        Private Function GetStatus() As TaskStatusDTO
            Dim status As New TaskStatusDTO With {.Id = Id, .Complete = Work.IsCompleted, .Failed = Failed,
                .Action = Action, .CurrentStep = [Step], .TotalSteps = Steps}
            SyncLock Messages
                status.Messages.AddRange(Messages)
            End SyncLock
            OnTaskStatus(status)
            Return status
        End Function

        Protected Overridable Sub OnTaskStatus(status As TaskStatusDTO)
        End Sub

        Protected Sub AddSteps(count As Integer)
            Steps += count
        End Sub

        Protected Sub NextStep(Optional count As Integer = 1)
            [Step] = Math.Min([Step] + count, Steps)
        End Sub

        Protected Sub SetAction(fmt As String, ParamArray args() As Object)
            Action = Jade.Core.CoreException.Format(fmt, args)
        End Sub

        Protected Sub AddInfo(fmt As String, ParamArray args() As Object)
            AddMessage(New TaskMessageDTO(TaskMessageLevel.Info, "Info", Jade.Core.CoreException.Format(fmt, args)))
        End Sub

        Protected Sub AddWarn(fmt As String, ParamArray args() As Object)
            AddMessage(New TaskMessageDTO(TaskMessageLevel.Warning, "Warning", Jade.Core.CoreException.Format(fmt, args)))
        End Sub

        Protected Sub AddError(fmt As String, ParamArray args() As Object)
            AddMessage(New TaskMessageDTO(TaskMessageLevel.Error, "Error", Jade.Core.CoreException.Format(fmt, args)))
        End Sub

        Protected Sub AddMessage(msg As TaskMessageDTO)
            SyncLock Messages
                Messages.Add(msg)
            End SyncLock
        End Sub

        Protected Shared Function ToJSON(obj As Object) As String
            Return JsonSerializer.Serialize(obj)
        End Function

    End Class

End Namespace
