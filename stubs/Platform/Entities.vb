' Stand-in for the host platform's entities, entity types, users and permissions, kept in the
' platform's in-memory store.
Imports Jade.Data
Imports Jade.Data.Entities
Imports ProspectDirector.Core.Files
Imports ProspectDirector.Core.Security

Namespace ProspectDirector.Core

    Public Class EntityType : Inherits ElementWithCustomId(Of EntityType, Integer)
        Public Property DefaultDocType As DocumentType
    End Class

    Public Class EntityBase : Inherits PersistableBase(Of EntityBase, Integer)
        Public Property Name As String
        Public Property Type As EntityType
        Public Property ParentId As Integer?
        Public ReadOnly Property ACL As New AccessControlList

        ''' <summary>The ids of the entities of a type (by custom id) with that name, ignoring case.</summary>
        Public Shared Function Find(typeCode As String, name As String) As List(Of Integer)
            Return DataStore.All(Of EntityBase)().
                Where(Function(e) String.Equals(e.Type?.CustomId, typeCode, StringComparison.OrdinalIgnoreCase) AndAlso
                                  String.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase)).
                Select(Function(e) e.Id).ToList()
        End Function
    End Class

    ''' <summary>The permissions granted on an entity, user by user.</summary>
    Public Class AccessControlList
        Private ReadOnly Grants As New Dictionary(Of Integer, Integer)

        Public Sub Grant(user As User, perms As Integer)
            Grants(user.Id) = perms
        End Sub

        Public Function HasPermissions(perms As Integer, user As User) As Boolean
            Dim granted = 0
            Return user IsNot Nothing AndAlso Grants.TryGetValue(user.Id, granted) AndAlso (granted And perms) = perms
        End Function
    End Class

    ''' <summary>Finds an entity's ancestors: depth 0 is the entity, 1 its parent, and so on.</summary>
    Public Class EntityCache
        Public Function GetEntity(id As Integer, depth As Integer) As EntityBase
            Dim entity = EntityBase.Load(id)
            For i = 1 To depth
                If entity?.ParentId Is Nothing Then Return Nothing
                entity = EntityBase.Load(entity.ParentId.Value)
            Next
            Return entity
        End Function
    End Class

End Namespace

Namespace ProspectDirector.Core.Security

    <Flags>
    Public Enum CheckedPermissions
        View = 1
        Write = 2
    End Enum

    Public Class User : Inherits PersistableBase(Of User, Integer)
        Friend Shared SignedInId As Integer?

        Public Property Name As String
        Public Property DisplayName As String
        Public Property SysAdmin As Boolean

        ''' <summary>The user that the platform data names as signed in.</summary>
        Public Shared Function GetCurrentUser() As User
            If SignedInId Is Nothing Then Return Nothing
            Return Load(SignedInId.Value)
        End Function

        Public Function IsSysAdmin(context As Object) As Boolean
            Return SysAdmin
        End Function

        ''' <summary>The ids of the users with that display name, ignoring case.</summary>
        Public Shared Function Find(displayName As String) As List(Of Integer)
            Return DataStore.All(Of User)().
                Where(Function(u) String.Equals(u.DisplayName, displayName, StringComparison.OrdinalIgnoreCase)).
                Select(Function(u) u.Id).ToList()
        End Function
    End Class

End Namespace
