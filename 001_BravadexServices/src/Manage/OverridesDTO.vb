Imports System.Runtime.Serialization

Namespace Manage
   <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
   Public NotInheritable Class OverridesDTO

      ''' <summary>
      ''' The overrides XML as text; Nothing when none is stored.
      ''' </summary>
      <DataMember()> _
        Public Property Content() As String

   End Class
End Namespace
