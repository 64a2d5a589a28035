Imports System.Runtime.Serialization

''' <summary>
''' Clients see the wire name BravadexWorkbookDTO, so renaming the class leaves the contract
''' unchanged.
''' </summary>
<DataContract([Namespace]:="http://schemas.example/v5.3.0/services", Name:="BravadexWorkbookDTO")> _
Public NotInheritable Class WorkbookDTO

   <DataMember()> _
     Public Property FileName() As String

   <DataMember()> _
     Public Property FilePath() As String

End Class
