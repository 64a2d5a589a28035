Imports System.Runtime.Serialization

''' <summary>
''' Keeps the default contract name ExportRequest; Manage.ExportRequest is renamed so the two
''' differ.
''' </summary>
<DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
Public NotInheritable Class ExportRequest

   <DataMember()> _
     Public Property EntityID() As Integer

   <DataMember()> _
     Public Property FileType() As WorkbookType

End Class
