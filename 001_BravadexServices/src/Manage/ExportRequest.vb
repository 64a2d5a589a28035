Imports System.Runtime.Serialization

Namespace Manage
   ''' <summary>
   ''' The IDs of the stored files to export; an empty set asks for all of them.
   ''' </summary>
   <DataContract([Namespace]:="http://schemas.example/v5.3.0/services", Name:="ManageExportRequest")> _
   Public NotInheritable Class ExportRequest

      <DataMember()> _
        Public Property FileIDs() As ISet(Of Guid) = New HashSet(Of Guid)

   End Class
End Namespace
