' Stand-in for the host framework's data layer (Jade.Data): sessions and transactions are plain
' scopes, and every persistable record is kept in memory, one list per record type.
Namespace Jade.Data

    ''' <summary>
    ''' The scope of one unit of work on the current thread. Parts of the host keep their own state
    ''' for the session in Items.
    ''' </summary>
    Public NotInheritable Class CoreSession
        Implements IDisposable

        <ThreadStatic()> Private Shared _Current As CoreSession

        Private ReadOnly Outer As CoreSession

        Public ReadOnly Property Items As New Dictionary(Of String, Object)

        Public Sub New()
            Outer = _Current
            _Current = Me
        End Sub

        ''' <summary>
        ''' The innermost open session of this thread; a new one stands alone when none is open.
        ''' </summary>
        Public Shared ReadOnly Property Current As CoreSession
            Get
                If _Current IsNot Nothing Then Return _Current
                Return (New CoreSession()).Close()
            End Get
        End Property

        Private Function Close() As CoreSession
            _Current = Outer
            Return Me
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Current Is Me Then Close()
        End Sub

    End Class

    ''' <summary>
    ''' Records are written as soon as they are persisted, so a transaction only marks the scope.
    ''' </summary>
    Public NotInheritable Class CoreTransaction
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>
    ''' Empties every record list, for a host that loads its records anew.
    ''' </summary>
    Public NotInheritable Class Records

        Private Shared ReadOnly Clearers As New List(Of Action)

        Private Sub New()
        End Sub

        Friend Shared Sub Register(clear As Action)
            SyncLock Clearers
                Clearers.Add(clear)
            End SyncLock
        End Sub

        Public Shared Sub Clear()
            SyncLock Clearers
                For Each c In Clearers
                    c()
                Next
            End SyncLock
        End Sub

    End Class

    Public MustInherit Class PersistableBase(Of T As PersistableBase(Of T, K), K)

        Private Shared ReadOnly Items As New List(Of T)

        Shared Sub New()
            Records.Register(Sub()
                                 SyncLock Items
                                     Items.Clear()
                                 End SyncLock
                             End Sub)
        End Sub

        Public Property Id As K

        Public Shared Function Load(id As K) As T
            SyncLock Items
                Return Items.FirstOrDefault(Function(x) EqualityComparer(Of K).Default.Equals(x.Id, id))
            End SyncLock
        End Function

        ''' <summary>
        ''' A copy of the stored records of this type, in the order they were stored.
        ''' </summary>
        Public Shared Function All() As List(Of T)
            SyncLock Items
                Return New List(Of T)(Items)
            End SyncLock
        End Function

        ''' <summary>
        ''' Stores the record; a record without an ID gets the next number or a new GUID.
        ''' </summary>
        Public Overridable Sub Persist()
            SyncLock Items
                If EqualityComparer(Of K).Default.Equals(Id, Nothing) Then
                    If GetType(K) Is GetType(Guid) Then
                        Id = CType(CObj(Guid.NewGuid()), K)
                    Else
                        Id = CType(CObj(Items.Select(Function(x) CInt(CObj(x.Id))).DefaultIfEmpty(0).Max() + 1), K)
                    End If
                End If
                If Not Items.Contains(CType(Me, T)) Then Items.Add(CType(Me, T))
            End SyncLock
        End Sub

        Public Overridable Sub Delete()
            SyncLock Items
                Items.Remove(CType(Me, T))
            End SyncLock
        End Sub

    End Class

    Public MustInherit Class ElementWithCustomId(Of T As ElementWithCustomId(Of T, K), K)
        Inherits PersistableBase(Of T, K)

        Public Property CustomId As String

        ''' <summary>
        ''' Custom IDs match ignoring case.
        ''' </summary>
        Public Overloads Shared Function Load(customId As String) As T
            Return All().FirstOrDefault(Function(x) String.Equals(x.CustomId, customId, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

End Namespace
