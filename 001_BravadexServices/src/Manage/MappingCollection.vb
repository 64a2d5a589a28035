Imports System.Runtime.Serialization

Namespace Manage
   ''' <summary>
   ''' Serialized as a plain sequence of MappingDTO items under the services namespace.
   ''' </summary>
   <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
   Public NotInheritable Class MappingCollection
      Inherits List(Of MappingDTO)

      ''' <summary>
      ''' Starts empty; items are added afterwards.
      ''' </summary>
      Public Sub New()
      End Sub

      ''' <summary>
      ''' Copies the items in enumeration order; a Nothing sequence throws from List's constructor.
      ''' </summary>
      Public Sub New(items As IEnumerable(Of MappingDTO))
         MyBase.New(items)
      End Sub

   End Class
End Namespace
