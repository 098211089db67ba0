' Exposes role-membership records as queryable detail models and writes new memberships or
' deletions through a repository. Every read starts from the repository's full set, optionally
' narrowed by search text, and is projected into AccessRoleMemberDetailsModel. The single-record,
' by-role and by-user lookups add their filters to that same query, so all conditions combine
' before it runs. AssignUsers queues one membership per user and entity pair and saves once at the
' end.
Imports System.Linq.Expressions
Imports SelraVik.MDT.Model
Imports System.Data

Namespace Areas.Admin
    Public Class AccessRoleMemberService

        ''' <summary>
        ''' Shared by every method; either built from the EF connection string or supplied to the
        ''' second constructor.
        ''' </summary>
        Private _context As AccessRoleMemberRepository

#Region " Constructors "

        Public Sub New()
            Dim block As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
            Dim model As MDTEntities = New MDTEntities(block)
            _context = New AccessRoleMemberRepository(model)
        End Sub

        Public Sub New(ByVal AccessRoleMemberRepository As AccessRoleMemberRepository)
            _context = AccessRoleMemberRepository
        End Sub

#End Region

#Region " Accessors "
        Public Function GetAccessRoleMember(ByVal AccessRoleMemberID As Integer) As AccessRoleMemberDetailsModel
            ' Filters the projected query by ID and returns Nothing when no record matches.
            Return Me.GetAccessRoleMembers().Where(Function(a) a.ID = AccessRoleMemberID).FirstOrDefault
        End Function

        Public Function GetAccessRoleMembers(Optional ByVal SearchString As String = "") As IQueryable(Of AccessRoleMemberDetailsModel)
            Dim newQueryable As IQueryable(Of AccessRoleMember) = _context.Get
            ' An empty or Nothing search string skips filtering, so the full set is returned.
            If Not String.IsNullOrEmpty(SearchString) Then
                ' A record matches if any one of the five role or user fields contains the text.
                newQueryable = newQueryable.Where(Function(s) s.AccessRole.Name.Contains(SearchString) Or
                                                              s.AccessRole.Description.Contains(SearchString) Or
                                                              s.User.Lastname.Contains(SearchString) Or
                                                              s.User.Firstname.Contains(SearchString) Or
                                                              s.User.Username.Contains(SearchString))
            End If

            Return newQueryable.Select(
                Function(r) New AccessRoleMemberDetailsModel With {
                    .ID = r.ID,
                    .AccessRoleID = r.AccessRoleID,
                    .AccessRoleName = r.AccessRole.Name,
                    .AccessRoleDescription = r.AccessRole.Description,
                    .UserID = r.UserID,
                    .Lastname = r.User.Lastname,
                    .Firstname = r.User.Firstname,
                    .UserName = r.User.Username,
                    .Instance = r.Instance,
                    .Type = r.AccessRole.Type
                    })
        End Function

        Public Function GetAccessRoleMembersByAccessRole(ByVal AccessRoleID As Integer, Optional ByVal SearchString As String = "") As IQueryable(Of AccessRoleMemberDetailsModel)
            ' The search filter is applied first and the role filter after it; for example, role 3
            ' with "smi" yields only role 3 members whose fields contain "smi".
            Return Me.GetAccessRoleMembers(SearchString).Where(Function(a) a.AccessRoleID = AccessRoleID)
        End Function

        Public Function GetAccessRoleMembersByUser(ByVal UserID As Integer, Optional ByVal SearchString As String = "") As IQueryable(Of AccessRoleMemberDetailsModel)
            Return Me.GetAccessRoleMembers(SearchString).Where(Function(a) a.UserID = UserID)
        End Function
#End Region

#Region " Public Commands "

        ''' <summary>
        ''' Users and Entities hold numeric strings. Convert.ToInt32 throws on non-numeric text, and
        ''' the exception escapes before SaveChanges is reached.
        ''' </summary>
        Public Function AssignUsers(ByVal AccessRoleID As Integer, ByVal Users() As String, ByVal Entities() As String) As Boolean

            ' For an AccessRoleID of zero or below, nothing is queued, yet SaveChanges still runs
            ' and True is returned.
            If AccessRoleID > 0 Then
                For Each user As String In Users
                    ' Assign specific UserInstance of User
                    If Entities IsNot Nothing AndAlso Entities.Count > 0 Then
                        ' Each user gets one membership per entity, so 2 users and 3 entities
                        ' queue 6 memberships.
                        For Each Entity As String In Entities
                            _context.AddAccessRoleMember(AccessRoleID, Convert.ToInt32(user), Convert.ToInt32(Entity))
                        Next
                    Else
                        ' Without entities, each user is added with instance 0.
                        _context.AddAccessRoleMember(AccessRoleID, Convert.ToInt32(user), 0)
                    End If
                Next
            End If
            ' Save new assignments
            _context.SaveChanges()
            Return True
        End Function

        Public Function DeleteAccessRoleMember(ByVal ID As Integer) As Boolean
            Dim result As Boolean = False

            ' An ID of zero or below returns False without calling the repository.
            If ID > 0 Then
                result = _context.Delete(ID)
            End If

            Return result
        End Function

#End Region

    End Class
End Namespace
