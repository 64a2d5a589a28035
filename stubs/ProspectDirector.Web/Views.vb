' Stand-in for the host platform's web layer (ProspectDirector.Services.Views): the views the
' host's records name, and the client that looks up the ID of a view's saved state.
Imports Jade.Data
Imports Jade.Services

Namespace ProspectDirector.Services.Views

    Public Class View : Inherits PersistableBase(Of View, Integer)

        Public Property Name As String
        Public Property StateId As String

    End Class

    Public Interface IViewService
        Function GetViewStateID(name As String) As ServiceResponse(Of String)
    End Interface

    Public Class ViewServiceClient : Implements IViewService

        ''' <summary>
        ''' The state ID of the view of that name (ignoring case); an error when there is none.
        ''' </summary>
        Public Function GetViewStateID(name As String) As ServiceResponse(Of String) Implements IViewService.GetViewStateID
            Dim found = View.All().FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then Return New ServiceResponse(Of String)(Nothing) With {.Error = "View not found: " & name}
            Return New ServiceResponse(Of String)(found.StateId)
        End Function

    End Class

End Namespace
