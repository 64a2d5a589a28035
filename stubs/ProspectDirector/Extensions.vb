' Stand-in for the host platform's extensions (ProspectDirector.Core.Extensions): extension
' definitions with their typed columns, and the rows of values each entity holds, in memory.
Imports System.Globalization
Imports Jade.Data

Namespace ProspectDirector.Core.Extensions

    Public Class Extension : Inherits ElementWithCustomId(Of Extension, Integer)

        Public Property Name As String
        Public Property IsList As Boolean
        Public ReadOnly Property Columns As New List(Of ExtensionColumn)

    End Class

    Public MustInherit Class ExtensionColumn

        Public Property Id As Integer
        Public Property CustomId As String
        Public Property Name As String

        Public ReadOnly Property ColumnClass As String
            Get
                Return ColumnType.Name
            End Get
        End Property

        Public ReadOnly Property ColumnType As Type
            Get
                Return Me.GetType()
            End Get
        End Property

        ''' <summary>
        ''' The stored value for the text (invariant culture); a reference column takes the ID.
        ''' </summary>
        Public Overridable Function ParseValue(text As String) As Object
            Return Integer.Parse(text, CultureInfo.InvariantCulture)
        End Function

    End Class

    Public Class BooleanColumn : Inherits ExtensionColumn
        Public Overrides Function ParseValue(text As String) As Object
            Return Boolean.Parse(text)
        End Function
    End Class

    Public Class DateTimeColumn : Inherits ExtensionColumn
        Public Overrides Function ParseValue(text As String) As Object
            Return Date.Parse(text, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class DecimalColumn : Inherits ExtensionColumn
        Public Overrides Function ParseValue(text As String) As Object
            Return Decimal.Parse(text, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class Int32Column : Inherits ExtensionColumn
    End Class

    Public Class Int64Column : Inherits ExtensionColumn
        Public Overrides Function ParseValue(text As String) As Object
            Return Long.Parse(text, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class StringColumn : Inherits ExtensionColumn
        Public Overrides Function ParseValue(text As String) As Object
            Return text
        End Function
    End Class

    Public Class ListColumn : Inherits ExtensionColumn
        Public Property SelectionList As SelectionList
    End Class

    Public Class SingleSelectListColumn : Inherits ListColumn
    End Class

    Public Class EntityColumn : Inherits ExtensionColumn
    End Class

    Public Class UserColumn : Inherits ExtensionColumn
    End Class

    ''' <summary>
    ''' One stored row of an extension for an entity.
    ''' </summary>
    Public Class ExtensionRow : Inherits PersistableBase(Of ExtensionRow, Integer)

        Public Property ExtensionId As Integer
        Public Property EntityId As Integer
        Public Property Values As New Dictionary(Of Integer, Object)

    End Class

    ''' <summary>
    ''' Reads and writes one row: changes stay in the object until Flush stores them.
    ''' </summary>
    Public Class ExtensionDAO

        Private ReadOnly Ext As Extension
        Private ReadOnly EntID As Integer
        Private Row As ExtensionRow
        Private ReadOnly Values As Dictionary(Of Integer, Object)

        ''' <summary>
        ''' A rowID of 0 stands for a new row, added by Flush.
        ''' </summary>
        Public Sub New(ext As Extension, entID As Integer, rowID As Integer)
            Me.Ext = ext
            Me.EntID = entID
            If rowID <> 0 Then Row = ExtensionRow.Load(rowID)
            Values = If(Row Is Nothing, New Dictionary(Of Integer, Object), New Dictionary(Of Integer, Object)(Row.Values))
        End Sub

        Public Sub SetObject(colID As Integer, value As Object)
            Values(colID) = value
        End Sub

        Public Function GetObject(colID As Integer, useDefault As Boolean) As Object
            Dim value As Object = Nothing
            Values.TryGetValue(colID, value)
            Return value
        End Function

        Public Sub Flush()
            If Row Is Nothing Then
                Row = New ExtensionRow With {.ExtensionId = Ext.Id, .EntityId = EntID}
                Row.Persist()
            End If
            Row.Values = New Dictionary(Of Integer, Object)(Values)
        End Sub

        Public Shared Function ListRowIDs(ext As Extension, entID As Integer) As List(Of Integer)
            Return ExtensionRow.All().Where(Function(x) x.ExtensionId = ext.Id AndAlso x.EntityId = entID).Select(Function(x) x.Id).ToList()
        End Function

        Public Shared Sub Delete(ext As Extension, entID As Integer, rowID As Integer)
            Dim row = ExtensionRow.Load(rowID)
            If row IsNot Nothing AndAlso row.ExtensionId = ext.Id AndAlso row.EntityId = entID Then row.Delete()
        End Sub

    End Class

    ''' <summary>
    ''' The extension data of one entity within a session.
    ''' </summary>
    Public Class ExtensionDAL

        Private ReadOnly Session As ExtensionSession

        Friend Sub New(session As ExtensionSession, entityID As Integer)
            Me.Session = session
            EntId = entityID
        End Sub

        Public ReadOnly Property EntId As Integer

        ''' <summary>
        ''' The entity's single row of the extension, the same object for the whole session.
        ''' </summary>
        Public Function GetDAO(ext As Extension) As ExtensionDAO
            Return Session.GetRowDAO(ext, EntId)
        End Function

    End Class

    ''' <summary>
    ''' Holds the rows read within the current session, so that Flush stores them together.
    ''' </summary>
    Public Class ExtensionSession

        Private ReadOnly DAOs As New Dictionary(Of String, ExtensionDAO)

        Public Shared Function GetCurrent() As ExtensionSession
            Dim items = CoreSession.Current.Items
            Dim session As Object = Nothing
            If Not items.TryGetValue(NameOf(ExtensionSession), session) Then
                session = New ExtensionSession
                items(NameOf(ExtensionSession)) = session
            End If
            Return CType(session, ExtensionSession)
        End Function

        Public Function GetDAL(entID As Integer, flags As Integer) As ExtensionDAL
            Return New ExtensionDAL(Me, entID)
        End Function

        Friend Function GetRowDAO(ext As Extension, entID As Integer) As ExtensionDAO
            Dim key = ext.Id & "/" & entID
            Dim dao As ExtensionDAO = Nothing
            If Not DAOs.TryGetValue(key, dao) Then
                dao = New ExtensionDAO(ext, entID, ExtensionDAO.ListRowIDs(ext, entID).FirstOrDefault())
                DAOs(key) = dao
            End If
            Return dao
        End Function

        Public Sub Flush()
            For Each dao In DAOs.Values
                dao.Flush()
            Next
        End Sub

    End Class

End Namespace
