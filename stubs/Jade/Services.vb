' Stand-in for the host framework's service contracts (Jade.Services): responses, faults and the
' task records that callers read.
Namespace Jade.Services

    Public Class ServiceResponse

        Public Shared ReadOnly Property OK As New ServiceResponse

        ''' <summary>
        ''' The error text; Nothing when the call succeeded.
        ''' </summary>
        Public Property [Error] As String

        Public ReadOnly Property HasError As Boolean
            Get
                Return [Error] IsNot Nothing
            End Get
        End Property

    End Class

    Public Class ServiceResponse(Of T) : Inherits ServiceResponse

        Public Sub New(data As T)
            Me.Data = data
        End Sub

        Public Property Data As T

    End Class

    ''' <summary>
    ''' The platform's own fault codes, apart from the ones each service defines.
    ''' </summary>
    Public Enum ServiceFaultCode
        EntityDataNotFound = 1001
        PluginFileNotFound = 1002
    End Enum

    Public Class ServiceException : Inherits Exception

        Public Sub New(code As Integer, msg As String, Optional args() As Object = Nothing)
            MyBase.New(Jade.Core.CoreException.Format(msg, args))
            Me.Code = code
        End Sub

        Public ReadOnly Property Code As Integer

        Public ReadOnly Property Tags As New Dictionary(Of String, Object)

        Public Function AddTag(name As String, value As Object) As ServiceException
            Tags(name) = value
            Return Me
        End Function

    End Class

End Namespace

Namespace Jade.Services.Tasks

    Public Class TaskDTO

        Public Sub New(id As String)
            Me.Id = id
        End Sub

        Public ReadOnly Property Id As String

    End Class

    Public Enum TaskMessageLevel
        Info
        Warning
        [Error]
    End Enum

    Public Class TaskMessageDTO

        Public Sub New(level As TaskMessageLevel, title As String, text As String)
            Me.Level = level
            Me.Title = title
            Me.Text = text
        End Sub

        Public ReadOnly Property Level As TaskMessageLevel
        Public ReadOnly Property Title As String
        Public ReadOnly Property Text As String
        Public ReadOnly Property Details As New List(Of String)

        Public Sub AddInfo(fmt As String, ParamArray args() As Object)
            Details.Add(Jade.Core.CoreException.Format(fmt, args))
        End Sub

    End Class

    Public Class TaskStatusDTO

        Public Property Id As String
        Public Property Complete As Boolean
        Public Property Failed As Boolean
        Public Property Action As String
        Public Property CurrentStep As Integer
        Public Property TotalSteps As Integer
        Public Property Messages As New List(Of TaskMessageDTO)
        Public Property Tags As New Dictionary(Of String, String)

    End Class

End Namespace
