' Maps role rows from the MDT database to RoleDetailsModel objects for listing, lookup, create,
' update and delete. Every call goes through one RoleRepository, which is either built from the
' MDT connection string or passed in. Each write copies the stored values back into the model it
' returns.
Imports System.Collections.Generic
Imports SelraVik.MDT.Model
Imports System.Web

Public Class RoleService

    Private _RoleRepository As RoleRepository

    Public Sub New()
        Dim ConnectionString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
        _RoleRepository = New RoleRepository(ConnectionString)
    End Sub

    Public Sub New(ByVal RoleRepository As RoleRepository)
        _RoleRepository = RoleRepository
    End Sub

    ''' <summary>
    ''' An empty search string returns every role; otherwise those whose name contains the text.
    ''' </summary>
    Public Function GetRoles(Optional SearchString As String = "") As IQueryable(Of RoleDetailsModel)
        ' The filter is added to the query before the projection, so the repository's query
        ' applies it.
        Dim roles = _RoleRepository.Get()
        If Not String.IsNullOrEmpty(SearchString) Then
            roles = roles.Where(Function(r) r.Role.Contains(SearchString))
        End If
        Return From r In roles
               Select New RoleDetailsModel With {.ID = r.ID, .Role = r.Role}
    End Function

    Public Function GetRoleHierarchy() As List(Of RoleHierarchyModel)
        Return _RoleRepository.GetRoleHierarchy
    End Function

    Public Function GetRole(ByVal ID As Integer) As RoleDetailsModel
        Dim Role As RoleIdentity = _RoleRepository.Get(ID)
        If Role Is Nothing Then
            Return Nothing
        End If
        Dim RoleDetails As New RoleDetailsModel

        ' InjectFrom copies the properties whose names and types match, such as ID and Role, from
        ' the entity to the model.
        Omu.ValueInjecter.StaticValueInjecter.InjectFrom(RoleDetails, Role)

        Return RoleDetails
    End Function

    Public Function AddRole(ByVal Role As RoleDetailsModel) As RoleDetailsModel
        If Not Role Is Nothing Then
            Dim RoleEntry As New RoleIdentity
            RoleEntry.Role = Role.Role
            RoleEntry = _RoleRepository.Add(RoleEntry)
            ' The ID is taken from the stored entry, so the caller gets the key assigned on
            ' insert. A Nothing role is returned as Nothing.
            Role.ID = RoleEntry.ID
            Role.Role = RoleEntry.Role
        End If
        Return Role
    End Function

    Public Function UpdateRole(ByVal Role As RoleDetailsModel) As RoleDetailsModel
        If Not Role Is Nothing Then
            Dim RoleEntry As RoleIdentity = _RoleRepository.Get(Role.ID)
            ' When no role has this ID, nothing is written and the model comes back as it was
            ' passed.
            If Not RoleEntry Is Nothing Then
                RoleEntry.Role = Role.Role
                RoleEntry = _RoleRepository.Update(RoleEntry)
                Role.Role = RoleEntry.Role
            End If
        End If
        Return Role
    End Function

    Public Function DeleteRole(ByVal ID As Integer) As Boolean
        Dim Deleted As Boolean = False
        ' IDs of zero or below never reach the repository and yield False.
        If ID > 0 Then
            Deleted = _RoleRepository.Delete(ID)
        End If
        Return Deleted
    End Function

End Class
