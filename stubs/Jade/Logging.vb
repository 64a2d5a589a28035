' Stand-in for the host framework's logging (Jade.Logging): each logger writes its lines to the
' console, which the host program prints as its answer.
Namespace Jade.Logging

    Public Interface ILog
        ReadOnly Property IsDebugEnabled As Boolean
        Sub DebugFormat(fmt As String, ParamArray args() As Object)
        Sub WarnFormat(fmt As String, ParamArray args() As Object)
        Sub ErrorFormat(fmt As String, ParamArray args() As Object)
        Sub [Error](msg As Object, ex As Exception)
    End Interface

    Public NotInheritable Class LogManager

        ''' <summary>
        ''' Debug lines are written only when this is set.
        ''' </summary>
        Public Shared Property DebugEnabled As Boolean

        Public Shared Function GetLogger(type As Type) As ILog
            Return New ConsoleLog(type.Name)
        End Function

        Private NotInheritable Class ConsoleLog
            Implements ILog

            Private ReadOnly Name As String

            Friend Sub New(name As String)
                Me.Name = name
            End Sub

            Public ReadOnly Property IsDebugEnabled As Boolean Implements ILog.IsDebugEnabled
                Get
                    Return DebugEnabled
                End Get
            End Property

            Public Sub DebugFormat(fmt As String, ParamArray args() As Object) Implements ILog.DebugFormat
                If DebugEnabled Then Write("DEBUG", String.Format(fmt, args))
            End Sub

            Public Sub WarnFormat(fmt As String, ParamArray args() As Object) Implements ILog.WarnFormat
                Write("WARN", String.Format(fmt, args))
            End Sub

            Public Sub ErrorFormat(fmt As String, ParamArray args() As Object) Implements ILog.ErrorFormat
                Write("ERROR", String.Format(fmt, args))
            End Sub

            Public Sub [Error](msg As Object, ex As Exception) Implements ILog.Error
                Write("ERROR", String.Format("{0} {1}", msg, ex?.Message))
            End Sub

            Private Sub Write(level As String, text As String)
                Console.Out.WriteLine("{0} {1}: {2}", level, Name, text)
            End Sub

        End Class

    End Class

End Namespace
