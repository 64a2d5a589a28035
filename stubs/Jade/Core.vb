' Stand-in for the host framework's core types (Jade.Core): its exception base, the string and
' assembly extensions, and the embedded resource loader.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Jade.Core

    Public Class CoreException : Inherits Exception

        Protected Sub New()
        End Sub

        Public Sub New(msg As String, ParamArray args() As Object)
            MyBase.New(Format(msg, args))
        End Sub

        Public Sub New(inner As Exception, msg As String, ParamArray args() As Object)
            MyBase.New(Format(msg, args), inner)
        End Sub

        ''' <summary>
        ''' Without arguments the message is taken as it is, braces and all.
        ''' </summary>
        Friend Shared Function Format(msg As String, args() As Object) As String
            If args Is Nothing OrElse args.Length = 0 Then Return msg
            Return String.Format(msg, args)
        End Function

    End Class

End Namespace

Namespace Jade.Core.Extensions

    Public Module StringExtensions

        <Extension()>
        Public Function ToEnum(Of T As Structure)(value As String, ignoreCase As Boolean) As T
            Return CType([Enum].Parse(GetType(T), value.Trim(), ignoreCase), T)
        End Function

        ''' <summary>
        ''' The concrete classes of the assembly that derive from T.
        ''' </summary>
        <Extension()>
        Public Function GetTypes(Of T)(assem As Assembly) As IEnumerable(Of Type)
            Return assem.GetTypes().Where(Function(x) x.IsClass AndAlso Not x.IsAbstract AndAlso GetType(T).IsAssignableFrom(x))
        End Function

    End Module

End Namespace

Namespace Jade.Core.Internals

    Public NotInheritable Class ResourceLoader

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The embedded resource of the type's assembly whose name ends with the given file name.
        ''' </summary>
        Public Shared Function GetStream(type As Type, name As String) As Stream
            Dim assem = type.Assembly
            Dim found = assem.GetManifestResourceNames().FirstOrDefault(
                Function(x) x.Equals(name, StringComparison.OrdinalIgnoreCase) OrElse x.EndsWith("." & name, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then Throw New FileNotFoundException("Resource not found: " & name)
            Return assem.GetManifestResourceStream(found)
        End Function

    End Class

End Namespace
