Imports System.Runtime.Serialization

Namespace Manage
   ''' <summary>
   ''' No Name is given, so the contract keeps the class name; FileName and FilePath travel
   ''' together.
   ''' </summary>
   <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
   Public NotInheritable Class ExportResponse

      <DataMember()> _
        Public Property FileName() As String

      <DataMember()> _
        Public Property FilePath() As String

   End Class
End Namespace
