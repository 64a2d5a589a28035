Imports System.Runtime.Serialization

''' <summary>
''' Asks for a workbook already uploaded to FilePath to be imported into an entity.
''' </summary>
<DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
Public NotInheritable Class ImportRequest

   <DataMember()> _
     Public Property EntityID() As Integer

   <DataMember()> _
     Public Property FileType() As WorkbookType

   <DataMember()> _
     Public Property FilePath() As String

   <DataMember()> _
     Public Property FileName() As String

   ''' <summary>
   ''' Optional: the folder that receives a copy of the imported file.
   ''' </summary>
   <DataMember()> _
     Public Property FolderID() As String

   <DataMember()> _
     Public Property DocumentTypeID() As String

   ''' <summary>
   ''' Optional: the rule set run after the import.
   ''' </summary>
   <DataMember()> _
     Public Property ScriptID() As Integer?

End Class
