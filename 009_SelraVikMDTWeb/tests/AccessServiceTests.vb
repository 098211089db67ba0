Imports System.Security.Principal
Imports System.Web.Configuration
Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Web
Imports Xunit
Imports Level = SelraVik.MDT.Web.AccessService.AccessLevel
Imports Area = SelraVik.MDT.Web.AccessService.ConfigurationType

''' <summary>
''' Access decisions of AccessService from the users and access roles of a real MDT database.
''' alice holds "Computer operators" (Read, Write, Create on details of computer 5, settings of
''' a group) and "Gateway readers" (Read on every location's gateways); bob is an admin; carol holds
''' "Computer operators" and "Computer deny" (Deny on details of every computer). HasAccess masks only
''' the Deny bit itself out of the combined level, so carol's Read still passes there, while her level
''' set carries Deny for the pages to refuse.
''' </summary>
Public Class AccessServiceTests
    Implements IClassFixture(Of AccessServiceTests.Database)

    ''' <summary>
    ''' Seeds the shared database once: three users, three access roles, one group and four role
    ''' memberships. Every test in the class reads this same data through the constructor, so none
    ''' of them may change it.
    ''' </summary>
    Public Class Database
        Inherits MDTDatabase
        ''' <summary>
        ''' Filled in by the database. The tests use it to build the expected level sets, whose last
        ''' field is the group of the operators role.
        ''' </summary>
        Public ReadOnly GroupID As Integer

        Sub New()
            ' All four repositories share one context, so the users and roles added here can be
            ' used at once by the memberships below.
            Dim context As New MDTEntities(EntityConnectionString)
            Dim users As New UserRepository(context), roles As New AccessRoleRepository(context), members As New AccessRoleMemberRepository(context)
            ' The group is added first so its ID can be set on the operators role. That role
            ' passes it on to alice's and carol's Computer level sets.
            GroupID = New GroupRepository(context).Add("Operators", "").ID
            Dim alice = users.Add(New User With {.Username = "LAB\alice", .IsAdmin = False})
            users.Add(New User With {.Username = "LAB\bob", .IsAdmin = True})
            Dim carol = users.Add(New User With {.Username = "LAB\carol", .IsAdmin = False})
            ' Details 7 combines Read, Write and Create, and Settings 1 is Read. Delete is left
            ' out, so alice's Delete check on computer 5 is expected to fail.
            Dim operators = roles.Add(New AccessRole With {.Name = "Computer operators", .Type = "C", .Details = 7, .Settings = 1, .GroupID = GroupID})
            Dim gateways = roles.Add(New AccessRole With {.Name = "Gateway readers", .Type = "L", .Gateways = 1})
            ' Details 16 is the Deny bit on its own. OR-ed with the operators' 7 it gives carol's
            ' expected Details of 23.
            Dim deny = roles.Add(New AccessRole With {.Name = "Computer deny", .Type = "C", .Details = 16})
            ' The third argument is the instance. 5 limits alice's operator role to computer 5,
            ' which is why her Read on computer 6 is expected False. The 0 used below applies a
            ' role to every location or computer.
            members.AddAccessRoleMember(operators.ID, alice.ID, 5)
            members.AddAccessRoleMember(gateways.ID, alice.ID, 0)
            members.AddAccessRoleMember(operators.ID, carol.ID, 0)
            members.AddAccessRoleMember(deny.ID, carol.ID, 0)
            members.SaveChanges()
        End Sub
    End Class

    Private ReadOnly db As Database

    Sub New(db As Database)
        Me.db = db
    End Sub

    ''' <summary>
    ''' A principal that carries only a user name and no roles, matching a Username stored by the
    ''' fixture or, for strangers, none.
    ''' </summary>
    Private Shared Function User(Name As String) As IPrincipal
        Return New GenericPrincipal(New GenericIdentity(Name), Nothing)
    End Function

    ''' <summary>
    ''' bob passes even for Delete, and an unknown name or a missing principal is refused. A
    ''' principal with an empty name gets the empty set: 0 0 0 0 True 0.
    ''' </summary>
    <Fact>
    Public Sub EnhancedSecurityOn_AdminsPassUnknownUsersAreRefused()
        Using domain As New SettingsDomain(db.Settings(True))
            Assert.Equal({"True", "False", "False", "False", "True", "0 0 0 0 True 0"}, domain.Run(AddressOf AdminsAndStrangers))
        End Using
    End Sub

    ''' <summary>
    ''' Each result is turned into a string so that booleans and a described level set can be
    ''' compared in one array.
    ''' </summary>
    Private Shared Function AdminsAndStrangers() As String()
        Dim access As New AccessService
        Return {access.HasAccess(User("LAB\bob"), "Computer", 5, Area.Details, Level.Delete).ToString(),
                access.HasAccess(User("LAB\nobody"), "Computer", 5, Area.Details, Level.Read).ToString(),
                access.HasAccess(Nothing, "Computer", 5, Area.Details, Level.Read).ToString(),
                access.UserIsAdmin(User("LAB\alice")).ToString(),
                access.UserIsAdmin(User("LAB\bob")).ToString(),
                Describe(access.GetAccessLevelSet(New GenericPrincipal(New GenericIdentity(""), Nothing), "Computer", 1))}
    End Function

    ''' <summary>
    ''' The last set is carol's: Details 23 = 7 Or 16, Settings 1 and the group. bob's set is 15 in
    ''' every area, with group 0.
    ''' </summary>
    <Fact>
    Public Sub EnhancedSecurityOn_RolesCombineAndDenyRefuses()
        Using domain As New SettingsDomain(db.Settings(True))
            Assert.Equal({True, False, False, True, False}, domain.Run(AddressOf Decide))
            Assert.Equal({"7 0 1 0 True " & db.GroupID, "0 1 0 0 True 0", "15 15 15 15 True 0", "23 0 1 0 True " & db.GroupID}, domain.Run(AddressOf Sets))
        End Using
    End Sub

    ''' <summary>
    ''' The fourth result is True because alice's gateway membership has instance 0 and so covers
    ''' location 9.
    ''' </summary>
    Private Shared Function Decide() As Boolean()
        Dim access As New AccessService
        Return {access.HasAccess(User("LAB\alice"), "Computer", 5, Area.Details, Level.Write),
                access.HasAccess(User("LAB\alice"), "Computer", 6, Area.Details, Level.Read),
                access.HasAccess(User("LAB\alice"), "Computer", 5, Area.Details, Level.Delete),
                access.HasAccess(User("LAB\alice"), "Location", 9, Area.Gateways, Level.Read),
                access.HasAccess(User("LAB\carol"), "Computer", 5, Area.Details, Level.Read)}
    End Function

    Private Shared Function Sets() As String()
        Dim access As New AccessService
        Return {Describe(access.GetAccessLevelSet(User("LAB\alice"), "Computer", 5)),
                Describe(access.GetAccessLevelSet(User("LAB\alice"), "Location", 9)),
                Describe(access.GetAccessLevelSet(User("LAB\bob"), "Location", 9)),
                Describe(access.GetAccessLevelSet(User("LAB\carol"), "Computer", 1))}
    End Function

    ''' <summary>
    ''' The order is Details, Gateways, Settings and Applications as integers, then Extended and
    ''' GroupID. For example, "0 1 0 0 True 0" means Gateways Read only.
    ''' </summary>
    Private Shared Function Describe(s As AccessLevelSet) As String
        Return String.Join(" ", CInt(s.Details), CInt(s.Gateways), CInt(s.Settings), CInt(s.Applications), s.Extended, s.GroupID)
    End Function

    ''' <summary>
    ''' With enhanced security off, even a missing principal may Delete and a stranger counts as
    ''' admin. The set has every area at 15, Extended False and GroupID -1.
    ''' </summary>
    <Fact>
    Public Sub EnhancedSecurityOff_EveryoneHasFullAccess()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"True", "True", "15 15 15 15 False -1"}, domain.Run(AddressOf Unrestricted))
        End Using
    End Sub

    Private Shared Function Unrestricted() As String()
        Dim access As New AccessService
        Return {access.HasAccess(Nothing, "Role", 1, Area.Roles, Level.Delete).ToString(),
                access.UserIsAdmin(User("LAB\nobody")).ToString(),
                Describe(access.GetAccessLevelSet(Nothing, "Role", 1))}
    End Function

End Class
