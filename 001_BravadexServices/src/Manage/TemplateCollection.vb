Imports System.Runtime.Serialization

Namespace Manage
   ''' <summary>
   ''' Serialized as a plain sequence of TemplateDTO items under the services namespace.
   ''' </summary>
   <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
   Public NotInheritable Class TemplateCollection
      Inherits List(Of TemplateDTO)

      ''' <summary>
      ''' Starts empty; items are added afterwards.
      ''' </summary>
      Public Sub New()
      End Sub

      ''' <summary>
      ''' Copies the items in enumeration order; a Nothing sequence throws from List's constructor.
      ''' </summary>
      Public Sub New(items As IEnumerable(Of TemplateDTO))
         MyBase.New(items)
      End Sub

   End Class
End Namespace
