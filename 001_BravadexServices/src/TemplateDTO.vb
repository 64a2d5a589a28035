Imports System.Runtime.Serialization

''' <summary>
''' The contract name BravadexTemplateDTO keeps it apart from Manage.TemplateDTO in the same XML
''' namespace.
''' </summary>
<DataContract([Namespace]:="http://schemas.example/v5.3.0/services", Name:="BravadexTemplateDTO")> _
Public NotInheritable Class TemplateDTO

   <DataMember()> _
     Public Property FileName() As String

   <DataMember()> _
     Public Property FilePath() As String

End Class
