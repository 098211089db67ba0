' Connects admin callers to the access-role repository. It converts AccessRole entities into
' AccessRoleDetailsModel and AccessRoleAssignmentModel objects, and converts models back into
' entities. The read methods return IQueryable projections over repository queries, so the
' filtering and projection run only when the caller enumerates the result. The write methods
' convert the incoming model into an entity and pass it to the repository. They then convert the
' returned entity back, so the caller sees the values the repository produced. Every method works
' through the one repository field, which either constructor sets.
Imports System.Web.Mvc
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc.Html
Imports System.ComponentModel
Imports System.Web
Imports SelraVik.MDT.Model
Imports System.Linq.Expressions


Namespace Areas.Admin
    Public Class AccessRoleService

#Region "Member"

        ''' <summary>
        ''' Set once by a constructor and used by every public method.
        ''' </summary>
        Private _AccessRoleRepository As AccessRoleRepository
#End Region

#Region "Constructor"

        ''' <summary>
        ''' Builds its own MDTEntities context from the EF connection string, and the repository
        ''' then holds that context.
        ''' </summary>
        Public Sub New()
            Dim Context As New MDTEntities(Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection))
            _AccessRoleRepository = New AccessRoleRepository(Context)
        End Sub

        ''' <summary>
        ''' Uses the supplied repository as is; no context is created here.
        ''' </summary>
        Public Sub New(ByVal AccessRoleRepository As AccessRoleRepository)
            _AccessRoleRepository = AccessRoleRepository
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Gets the specified accessrole.
        ''' </summary>
        ''' <param name="AccessRoleID">The accessrole ID.</param>
        Public Function GetAccessRole(ByVal AccessRoleID As Integer) As AccessRoleDetailsModel

            ' Passes an empty search so GetAccessRoles applies no text filter, then adds the ID
            ' condition to the same query. FirstOrDefault runs the query and yields Nothing when
            ' no role has that ID.
            Return (From a In GetAccessRoles("") Where a.ID = AccessRoleID).FirstOrDefault

        End Function

        ''' <summary>
        ''' Retrieves the list of AccessRoleModels.
        ''' </summary>
        Public Function GetAccessRoles(Optional ByVal SearchString As String = "") As IQueryable(Of AccessRoleDetailsModel)

            ' Nothing is fetched at this point; the following statements only compose further
            ' query operators onto this result.
            Dim Result = _AccessRoleRepository.Get()

            ' A null or empty search returns every role. Otherwise a role matches when the text
            ' occurs in its name, its description, or its group's name or description. For
            ' example, "adm" matches a role whose group is named "Admins" even if the role's own
            ' name does not contain it.
            If Not String.IsNullOrEmpty(SearchString) Then
                Result = From s In Result _
                         Where s.Name.Contains(SearchString) _
                         Or s.Description.Contains(SearchString) _
                         Or s.Group.Name.Contains(SearchString) _
                         Or s.Group.Description.Contains(SearchString)
            End If


            ' Flattens the related Group into GroupName and GroupDescription so callers need no
            ' navigation property. The projection is deferred like the filter above.
            Return From r In Result _
                    Select New AccessRoleDetailsModel With { _
                        .ID = r.ID, _
                        .Name = r.Name, _
                        .Description = r.Description, _
                        .Administrators = r.Administrators, _
                        .Applications = r.Applications, _
                        .Default = r.Default, _
                        .Details = r.Details, _
                        .Gateways = r.Gateways, _
                        .Packages = r.Packages, _
                        .Roles = r.Roles, _
                        .Settings = r.Settings, _
                        .Type = r.Type, _
                        .GroupID = r.GroupID, _
                        .GroupName = r.Group.Name, _
                        .GroupDescription = r.Group.Description _
                        }


        End Function

        ''' <summary>
        ''' Each row is one membership record of the user, not a role. ID is the membership's key
        ''' and AccessRoleID the role's key. The role fields are copied from its AccessRole, and
        ''' Username comes from the linked User.
        ''' </summary>
        Public Function GetAccessRoleAssignments(ByVal UserID As Integer) As IQueryable(Of AccessRoleAssignmentModel)

            Dim Result = _AccessRoleRepository.GetByUser(UserID)

            Return From r In Result _
                    Select New AccessRoleAssignmentModel With { _
                        .ID = r.ID, _
                        .AccessRoleID = r.AccessRoleID, _
                        .Name = r.AccessRole.Name, _
                        .Description = r.AccessRole.Description, _
                        .Administrators = r.AccessRole.Administrators, _
                        .Applications = r.AccessRole.Applications, _
                        .Default = r.AccessRole.Default, _
                        .Details = r.AccessRole.Details, _
                        .Gateways = r.AccessRole.Gateways, _
                        .Packages = r.AccessRole.Packages, _
                        .Roles = r.AccessRole.Roles, _
                        .Settings = r.AccessRole.Settings, _
                        .Type = r.AccessRole.Type, _
                        .GroupID = r.AccessRole.GroupID, _
                        .GroupName = r.AccessRole.Group.Name, _
                        .GroupDescription = r.AccessRole.Group.Description, _
                        .UserID = r.UserID, _
                        .Username = r.User.Username _
                        }

        End Function


        ''' <summary>
        ''' IdentityType is passed through unchanged, and how it restricts the result is decided by
        ''' the repository. The projection matches the one in GetAccessRoles.
        ''' </summary>
        Public Function GetDefaultAccessRoles(Optional ByVal IdentityType As String = "") As IQueryable(Of AccessRoleDetailsModel)

            Dim Result = _AccessRoleRepository.GetDefault(IdentityType)

            Return From r In Result _
                    Select New AccessRoleDetailsModel With { _
                        .ID = r.ID, _
                        .Name = r.Name, _
                        .Description = r.Description, _
                        .Administrators = r.Administrators, _
                        .Applications = r.Applications, _
                        .Default = r.Default, _
                        .Details = r.Details, _
                        .Gateways = r.Gateways, _
                        .Packages = r.Packages, _
                        .Roles = r.Roles, _
                        .Settings = r.Settings, _
                        .Type = r.Type, _
                        .GroupID = r.GroupID, _
                        .GroupName = r.Group.Name, _
                        .GroupDescription = r.Group.Description _
                        }


        End Function

        ''' <summary>
        ''' Adds a new accessrole.
        ''' </summary>
        ''' <param name="AccessRole">The accessrole to be added.</param>
        Public Function AddAccessRole(ByVal AccessRole As AccessRoleDetailsModel) As AccessRoleDetailsModel

            ' A Nothing model is returned unchanged without touching the repository.
            If AccessRole IsNot Nothing Then
                Dim AccessRoleToAdd As New AccessRole
                ' The target entity starts with ID 0, so ConvertToAccessRole copies the model's ID
                ' into it.
                AccessRoleToAdd = ConvertToAccessRole(AccessRole)

                ' Keeps the entity the repository hands back, so values set during the add appear
                ' in the returned model.
                AccessRoleToAdd = _AccessRoleRepository.Add(AccessRoleToAdd)

                ' ConvertToAccessRoleDetailsModel reads Group.Name, so the returned entity must
                ' have its Group reachable.
                AccessRole = ConvertToAccessRoleDetailsModel(AccessRoleToAdd)
            End If

            Return AccessRole

        End Function

        ''' <summary>
        ''' Updates the specified accessrole.
        ''' </summary>
        ''' <param name="AccessRole">The accessrole to be updated.</param>
        Public Function UpdateAccessRole(ByVal AccessRole As AccessRoleDetailsModel) As AccessRoleDetailsModel

            ' If the model is Nothing or no stored role has its ID, the input model is returned as
            ' given, with no change made.
            If AccessRole IsNot Nothing Then
                Dim AccessRoleToUpdate = _AccessRoleRepository.Get(AccessRole.ID)
                If AccessRoleToUpdate IsNot Nothing Then
                    ' Copies the model onto the loaded entity in place. The entity's nonzero ID is
                    ' kept rather than overwritten.
                    AccessRoleToUpdate = ConvertToAccessRole(AccessRole, AccessRoleToUpdate)

                    AccessRoleToUpdate = _AccessRoleRepository.Update(AccessRoleToUpdate)

                    AccessRole = ConvertToAccessRoleDetailsModel(AccessRoleToUpdate)
                End If
            End If

            Return AccessRole

        End Function

        ''' <summary>
        ''' Deletes the specified accessrole.
        ''' </summary>
        ''' <param name="ID">The accessrole ID.</param>
        Public Function DeleteAccessRole(ByVal ID As Integer) As Boolean

            Dim Deleted As Boolean = False

            ' IDs of zero or below never reach the repository, and the result stays False.
            If ID > 0 Then
                Deleted = _AccessRoleRepository.Delete(ID)
            End If

            Return Deleted
        End Function

        ''' <summary>
        ''' Assigns a list of Users to an access role
        ''' </summary>
        ''' <param name="AccessRoleID">The access role ID.</param>
        ''' <param name="Users">The list of users to assign.</param>
        ''' <param name="Entities">The list of entities to assign to</param>
        Function AssignUsers(ByVal AccessRoleID As Integer, ByVal Users As String(), ByVal Entities As String()) As Boolean

            ' For each user, one membership is added per entity with Instance set to that entity,
            ' or a single membership with Instance 0 when Entities is empty. For example, users
            ' {"5","7"} with entities {"1","2"} give four rows (5/1, 5/2, 7/1, 7/2), and the same
            ' users with no entities give two rows with Instance 0. A non-numeric string makes
            ' Convert.ToInt32 throw. When the ID is not positive or no role is found, the function
            ' ends without a Return and so yields False.
            If AccessRoleID > 0 Then
                Dim AccessRole = _AccessRoleRepository.Get(AccessRoleID)

                If AccessRole IsNot Nothing Then
                    For Each User_ID In Users
                        If Entities.Count > 0 Then
                            For Each Entity As String In Entities
                                Dim Assignment As New AccessRoleMember
                                Assignment.AccessRoleID = AccessRole.ID
                                Assignment.UserID = Convert.ToInt32(User_ID)
                                Assignment.Instance = Convert.ToInt32(Entity)
                                AccessRole.Users_AccessRoles.Add(Assignment)
                            Next
                        Else
                            Dim Assignment As New AccessRoleMember
                            Assignment.AccessRoleID = AccessRole.ID
                            Assignment.UserID = Convert.ToInt32(User_ID)
                            Assignment.Instance = 0
                            AccessRole.Users_AccessRoles.Add(Assignment)
                        End If
                    Next
                    ' All memberships built in the loop are saved together through a single update
                    ' of the role.
                    _AccessRoleRepository.Update(AccessRole)
                    Return True
                End If
            End If
        End Function

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Converts the specified AccessRoleModel into an AccessRole.
        ''' </summary>
        ''' <param name="AccessRole">The AccessRole as AccessRoleModel to be converted.</param>
        ''' <param name="Result">Optional: The AccessRole object to receive the results.</param>
        Private Function ConvertToAccessRole(ByVal AccessRole As AccessRoleDetailsModel, Optional ByVal Result As AccessRole = Nothing) As AccessRole

            ' With no target entity given, a new one is created, which is the add path. The update
            ' path passes the stored entity instead.
            If IsNothing(Result) Then Result = New AccessRole
            If AccessRole IsNot Nothing Then
                ' The ID is copied only into an entity that has none. Example: a new entity with
                ' ID 0 takes the model's ID, while a stored entity with ID 12 keeps 12 whatever
                ' the model carries.
                If Result.ID = 0 Then Result.ID = AccessRole.ID
                Result.Name = AccessRole.Name
                Result.Description = AccessRole.Description
                Result.Administrators = AccessRole.Administrators
                Result.Applications = AccessRole.Applications
                Result.Details = AccessRole.Details
                Result.Gateways = AccessRole.Gateways
                Result.Packages = AccessRole.Packages
                Result.Roles = AccessRole.Roles
                Result.Settings = AccessRole.Settings
                Result.Default = AccessRole.Default
                Result.Type = AccessRole.Type
                ' Only the foreign key is set; the Group navigation property is left as it is.
                Result.GroupID = AccessRole.GroupID
            End If

            Return Result

        End Function

        ''' <summary>
        ''' Converts the specified AccessRole into an AccessRoleModel.
        ''' </summary>
        ''' <param name="AccessRole">The accessrole to be converted.</param>
        Private Function ConvertToAccessRoleDetailsModel(ByVal AccessRole As AccessRole) As AccessRoleDetailsModel

            ' A Nothing entity yields an empty model with default field values, not Nothing.
            Dim Result As New AccessRoleDetailsModel
            If AccessRole IsNot Nothing Then
                Result.ID = AccessRole.ID
                Result.Name = AccessRole.Name
                Result.Description = AccessRole.Description
                Result.Administrators = AccessRole.Administrators
                Result.Applications = AccessRole.Applications
                Result.Default = AccessRole.Default
                Result.Details = AccessRole.Details
                Result.Gateways = AccessRole.Gateways
                Result.Packages = AccessRole.Packages
                Result.Roles = AccessRole.Roles
                Result.Settings = AccessRole.Settings
                Result.Type = AccessRole.Type
                Result.GroupID = AccessRole.GroupID
                ' Group must not be Nothing here, or reading its Name throws a
                ' NullReferenceException.
                Result.GroupName = AccessRole.Group.Name
                Result.GroupDescription = AccessRole.Group.Description
            End If

            Return Result

        End Function

#End Region

    End Class

End Namespace
