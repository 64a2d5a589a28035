Imports Aspose.Cells
Imports ProspectDirector.Core.Extensions

Namespace Services

Partial Friend NotInheritable Class ImportTask

    Private Sub ImportSSL(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        Dim value As String = Nothing
        Dim id As Integer? = Nothing
        If Not HasNullValue(mc, cell) Then
            value = cell.StringValueWithoutFormat.Trim()
            ' The cell text must equal, ignoring case, the value of one item of the column's
            ' selection list. The compared value is that text against the stored item's value.
            Dim list = DirectCast(col, ListColumn).SelectionList
            Dim item = list.Items.FirstOrDefault(Function(x) String.Equals(x.Value, value, StringComparison.OrdinalIgnoreCase))
            If item Is Nothing Then
                OnError(mc, col, cell, "'{0}' is not an item of the selection list {1}.", value, list.CustomId)
                Exit Sub
            End If
            id = item.Id
        End If
        If Not SetValue(dao, mc, col, id) Then
            CompareValues(mc, col, cell, value, GetListItem(dao, col)?.Value)
        End If
    End Sub

End Class

End Namespace
