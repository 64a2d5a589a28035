Imports System.Runtime.Serialization

Namespace Manage
   ''' <summary>
   ''' A zip package already uploaded to the server.
   ''' </summary>
   <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
   Public NotInheritable Class PackageDTO

      <DataMember()> _
        Public Property FilePath() As String

   End Class
End Namespace
