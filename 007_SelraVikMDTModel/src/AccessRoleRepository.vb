' Repository for access roles and their user memberships, built over an MDTEntities context that
' it either creates from a connection string or receives from the caller. Queries return
' IQueryable results, so filtering runs when the caller enumerates them. Add, Update and Delete
' each call SaveChanges themselves. The role-resolution overload joins the default roles from
' GetDefault with the roles a user holds through membership rows.
Imports System.Data.Objects
Imports System.Linq

Public Class AccessRoleRepository
    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Public Sub New(ByVal ConnectionString As String)
        Try
            ' An empty connection string only logs a warning and leaves the context as Nothing.
            If ConnectionString <> "" Then
                logger.Debug("Creating new AccessRole Repository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate AccessRole Repository.")
            End If
        Catch ex As Exception
            logger.ErrorException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    Public Sub New(ByVal MDTContext As MDTEntities)
        Try
            If Not MDTContext Is Nothing Then
                logger.Debug("Creating new AccessRole Repository")
                ' A context passed in is used as it is, so changes saved here share that context
                ' with its other users.
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate AccessRoleRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub

    Public Function [Get]() As IQueryable(Of AccessRole)
        ' Include("Group") loads each role's related Group in the same query.
        Return context.AccessRoles.Include("Group")
    End Function

    Public Function [Get](ByVal AccessRoleID As Integer) As AccessRole
        Return context.AccessRoles.Where(Function(a) a.ID = AccessRoleID).FirstOrDefault()
    End Function

    Public Function [GetByUser](ByVal UserID As Integer) As IQueryable(Of AccessRoleMember)
        If UserID > 0 Then
            ' Only memberships whose role has Type "A" are returned, and each row carries its User
            ' and AccessRole.
            Return context.AccessRoleMembers.Include("User").Include("AccessRole").Where(Function(u) u.UserID = UserID And u.AccessRole.Type = "A")
        Else
            logger.Error("No valid UserID supplied")
            Throw New ArgumentException("No valid UserID supplied.", "UserID")
        End If
    End Function

    Public Function [Get](ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal UserID As Integer) As IQueryable(Of AccessRole)
        Dim Result As IQueryable(Of AccessRole)
        Dim MemberRoles As IQueryable(Of AccessRole)

        ' Default roles for the type are always part of the result, even when the user has no
        ' membership rows.
        Result = GetDefault(IdentityType)

        If IdentityID = 0 Then
            ' An IdentityID of 0 ignores the membership's Instance, so every membership of the
            ' user with a matching type or type "A" counts.
            MemberRoles = (From u In context.AccessRoleMembers.Where(Function(u) (u.AccessRole.Type = IdentityType Or u.AccessRole.Type = "A") And u.User.ID = UserID)
                      Select u.AccessRole).Union(Result)
        Else
            ' Otherwise a membership counts when its Instance equals IdentityID or is 0. For
            ' example, with IdentityID 5, rows with Instance 5 or 0 match and rows with Instance 7
            ' do not.
            MemberRoles = (From u In context.AccessRoleMembers.Where(Function(u) (u.Instance = IdentityID Or u.Instance = 0) _
                                                                     And (u.AccessRole.Type = IdentityType Or u.AccessRole.Type = "A") _
                                                                     And u.User.ID = UserID)
                      Select u.AccessRole).Union(Result)
        End If

        Return MemberRoles.Distinct()
    End Function

    Public Function GetDefault(Optional ByVal IdentityType As String = "") As IQueryable(Of AccessRole)
        If String.IsNullOrEmpty(IdentityType) Then
            ' With no type given, every default role is returned whatever its Type.
            Return context.AccessRoles.Where(Function(a) a.Default = True)
        Else
            Return context.AccessRoles.Where(Function(a) a.Default = True And (a.Type = IdentityType Or a.Type = "A"))
        End If
    End Function

    Public Function Add(ByVal AccessRole As AccessRole) As AccessRole
        If AccessRole IsNot Nothing Then
            ' Missing fields are filled before insert so the saved row has a Default flag, a Type,
            ' a Name and a Description.
            If AccessRole.Default Is Nothing Then
                AccessRole.Default = False
            End If
            ' In Visual Basic a Nothing string equals "", so a missing Type also becomes "A".
            If AccessRole.Type = "" Then
                AccessRole.Type = "A"
            End If
            If String.IsNullOrEmpty(AccessRole.Name) Then
                ' The generated name uses the current role count, so with 3 roles stored the new
                ' one is named "AccessRole3".
                AccessRole.Name = "AccessRole" & context.AccessRoles.Count().ToString()
            End If
            If String.IsNullOrEmpty(AccessRole.Description) Then
                AccessRole.Description = ""
            End If

            context.AddToAccessRoles(AccessRole)
            context.SaveChanges()
        End If

        ' A Nothing argument is returned as Nothing and nothing is saved.
        Return AccessRole
    End Function

    Public Function Update(ByVal AccessRole As AccessRole) As AccessRole
        Dim Role As AccessRole = Nothing
        Try
            Dim origItem = context.AccessRoles.Where(Function(c) c.ID = AccessRole.ID).FirstOrDefault()
            ' ApplyCurrentValues needs an entity with the same key already tracked by the context.
            ' The query above loads it. On any failure the error is traced and passed on to the
            ' caller.
            context.ApplyCurrentValues("AccessRoles", AccessRole)
            context.SaveChanges()
            ' The caller's object is returned, not the tracked entity that was loaded.
            Role = AccessRole
        Catch ex As Exception
            If ex.InnerException IsNot Nothing Then
                System.Diagnostics.Trace.WriteLine(ex.Message & ex.InnerException.ToString())
            Else
                System.Diagnostics.Trace.WriteLine(ex.Message)
            End If
            Throw
        End Try
        Return Role
    End Function

    Public Function Delete(ByVal AccessRoleID As Integer) As Boolean
        Dim Role As AccessRole
        Dim RoleMembers As IQueryable(Of AccessRoleMember)
        Dim Success As Boolean = False

        Role = context.AccessRoles.Where(Function(c) c.ID = AccessRoleID).FirstOrDefault()
        If Not Role Is Nothing Then
            ' Membership rows are deleted before their role, and one SaveChanges call commits both
            ' together.
            RoleMembers = context.AccessRoleMembers.Where(Function(a) a.AccessRoleID = AccessRoleID)
            For Each RoleMember In RoleMembers
                context.DeleteObject(RoleMember)
            Next

            context.DeleteObject(Role)
            context.SaveChanges()
            Success = True
        End If
        ' False means no role had the given ID, so nothing was deleted.
        Return Success

    End Function

End Class
