Imports System.Runtime.Serialization

Namespace Manage
   ''' <summary>
   ''' The contract name stays MappingDTO; the members match Manage.TemplateDTO one for one.
   ''' </summary>
   <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
   Public NotInheritable Class MappingDTO

      <DataMember()> _
        Public Property ID() As Guid

      <DataMember()> _
        Public Property Name() As String

      <DataMember()> _
        Public Property Type() As String

      <DataMember()> _
        Public Property Version() As String

      <DataMember()> _
        Public Property CreatedBy() As String

      ''' <summary>
      ''' Text, not a Date, so no date format is imposed when serialized.
      ''' </summary>
      <DataMember()> _
        Public Property CreatedDate() As String

   End Class
End Namespace
