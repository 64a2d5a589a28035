' Stand-in for the host platform's core records (ProspectDirector.Core and .Security): entities,
' their types and access lists, document types, users and groups, all kept in memory.
Imports Jade.Data
Imports ProspectDirector.Core.Security

Namespace ProspectDirector.Core

    Public Class EntityBase : Inherits PersistableBase(Of EntityBase, Integer)

        Public Property Name As String
        Public Property Type As EntityType
        Public Property ParentId As Integer?
        Public ReadOnly Property ACL As New AccessControlList

        ''' <summary>
        ''' The IDs of the entities of that type (by custom ID) with that name, both ignoring case.
        ''' </summary>
        Public Shared Function Find(typeID As String, name As String) As List(Of Integer)
            Return All().Where(Function(x) String.Equals(x.Type?.CustomId, typeID, StringComparison.OrdinalIgnoreCase) _
                AndAlso String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase)).Select(Function(x) x.Id).ToList()
        End Function

    End Class

    Public Class EntityType : Inherits ElementWithCustomId(Of EntityType, Integer)

        Public Property Name As String
        Public Property DefaultDocType As DocumentType

    End Class

    Public Class DocumentType : Inherits ElementWithCustomId(Of DocumentType, Integer)

        Public Property Name As String
        Public Property IsDefault As Boolean

        Public Shared Function LoadDefault() As DocumentType
            Return All().FirstOrDefault(Function(x) x.IsDefault)
        End Function

    End Class

    Public Enum EntityStatus
        Draft
        Published
    End Enum

    Public Class EntityCache

        ''' <summary>
        ''' The ancestor that many levels above the entity (0 is the entity itself), or Nothing.
        ''' </summary>
        Public Function GetEntity(entID As Integer, depth As Integer) As EntityBase
            Dim ent = EntityBase.Load(entID)
            For i = 1 To depth
                If ent Is Nothing OrElse ent.ParentId Is Nothing Then Return Nothing
                ent = EntityBase.Load(ent.ParentId.Value)
            Next
            Return ent
        End Function

    End Class

    Public Class SelectionListItem : Inherits PersistableBase(Of SelectionListItem, Integer)

        Public Property Value As String

    End Class

    Public Class SelectionList : Inherits ElementWithCustomId(Of SelectionList, Integer)

        Public ReadOnly Property Items As New List(Of SelectionListItem)

    End Class

End Namespace

Namespace ProspectDirector.Core.Security

    <Flags()>
    Public Enum Permission
        View = 1
        Edit = 2
    End Enum

    <Flags()>
    Public Enum AccessLevel
        Export = 4
    End Enum

    ''' <summary>
    ''' Grants permission bits to users and groups.
    ''' </summary>
    Public Class AccessControlList

        Public ReadOnly Property UserGrants As New Dictionary(Of Integer, Integer)
        Public ReadOnly Property GroupGrants As New Dictionary(Of Integer, Integer)

        Public Function HasPermissions(perms As Integer, user As User) As Boolean
            If user Is Nothing Then Return False
            Dim granted = 0
            Dim bits = 0
            If UserGrants.TryGetValue(user.Id, bits) Then granted = granted Or bits
            For Each gid In user.GetGroupIDs()
                If GroupGrants.TryGetValue(gid, bits) Then granted = granted Or bits
            Next
            Return (granted And perms) = perms
        End Function

    End Class

    Public Class User : Inherits PersistableBase(Of User, Integer)

        ''' <summary>
        ''' The user the host acts for.
        ''' </summary>
        Public Shared Property Current As User

        Public Property Login As String
        Public Property DisplayName As String
        Public ReadOnly Property GroupIDs As New List(Of Integer)

        Public Shared Function GetCurrentUser() As User
            Return Current
        End Function

        ''' <summary>
        ''' The IDs of the users whose login or display name is the text, ignoring case.
        ''' </summary>
        Public Shared Function Find(text As String) As List(Of Integer)
            Return All().Where(Function(x) String.Equals(x.Login, text, StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(x.DisplayName, text, StringComparison.OrdinalIgnoreCase)).Select(Function(x) x.Id).ToList()
        End Function

        Public Function GetGroupIDs() As List(Of Integer)
            Return New List(Of Integer)(GroupIDs)
        End Function

    End Class

    Public Class Group : Inherits ElementWithCustomId(Of Group, Integer)

        Public Const SystemAdministrators As String = "administrators"

        Public Property Name As String

        Public Shared Function GetSystemAdministratorsID() As Integer
            Return If(Load(SystemAdministrators)?.Id, 0)
        End Function

    End Class

End Namespace
