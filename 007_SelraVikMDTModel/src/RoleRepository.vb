Imports System.Data.Objects

''' <summary>
''' Wraps one MDTEntities context. A missing argument only logs, so context can stay Nothing and
''' later calls then fail on it.
''' </summary>
Public Class RoleRepository
    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()


#Region "Construktor/Destructor"

    ''' <summary>
    ''' An empty string leaves context as Nothing; exceptions here are logged at Error level and
    ''' rethrown.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        Try
            If Not ConnectionString = "" Then
                logger.Debug("Creating new RoleRepositry")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate RoleRepository.")
            End If
        Catch ex As Exception
            logger.ErrorException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    Public Sub New(ByVal MDTContext As MDTEntities)
        Try
            If Not MDTContext Is Nothing Then
                logger.Debug("Creating new RoleRepository")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate RoleRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub


#End Region

#Region "CRUD-Functions"

#Region "Query Functions"
    ''' <summary>
    ''' Gets all available roles
    ''' </summary>
    ''' <remarks></remarks>
    Public Function [Get]() As IQueryable(Of RoleIdentity)
        logger.Debug("Get Roles")
        Return context.RoleIdentities
    End Function

    ''' <summary>
    ''' Gets a specific identity
    ''' </summary>
    ''' <param name="RoleID">Unique Role ID</param>
    ''' <remarks></remarks>
    Public Function [Get](ByVal RoleID As Int32) As RoleIdentity
        logger.Debug("Get Role Identity for ID {0}", RoleID)
        ' Returns Nothing when no role has this ID.
        Return (context.RoleIdentities.Where(Function(r) r.ID = RoleID).FirstOrDefault())
    End Function

    ''' <summary>
    ''' Gets all available roles, which are not assigned to the current Role
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetAvailable(ByVal IdentityType As String, ByVal IdentityID As Int32) As IQueryable(Of RoleIdentity)
        'First get all assigned roles. This depends on the IdentityType
        'IdentityType String
        '"C" for Computer with ID "ID"
        '"UR" for User with its roles having ID "ID"
        '"R" for roles with ID "ID"
        '"UD" for User with its roles with ID "ID"

        Dim roles = (From sr As Settings_Role In context.Settings_Roles _
                    Where sr.Type = IdentityType _
                        And sr.ID = IdentityID _
                    Select "'" & sr.Role.Replace("'", "''") & "'").Distinct().ToList()

        ' Only the first character is checked, so any type starting with "R" also excludes its
        ' parent chain. An empty IdentityType throws here.
        If IdentityType.Substring(0, 1) = "R" Then
            ' Current Role is a role itself and might be assigned as childrole to other roles.
            GetHierarchy(roles, IdentityID, 1)
        End If


        ' With no assigned roles the filter is skipped, because an empty NOT IN list is not built
        ' and every role is returned.
        If Not IsNothing(roles) AndAlso roles.Count > 0 Then
            Dim rolelist As String = String.Join(", ", roles)
            ' Entity SQL string filter with "it" as the row alias. Names were quoted above with
            ' single quotes doubled, e.g. O'Brien becomes 'O''Brien'.
            Dim rolequery As ObjectQuery(Of RoleIdentity) = context.RoleIdentities.Where("it.Role NOT IN {" & rolelist & "}")
            Return rolequery
        Else
            Return context.RoleIdentities
        End If
    End Function


    ''' <summary>
    ''' Adds this role, then recurses into every role it is assigned under. Those are Type "R" rows
    ''' whose Role matches this name, with the parent's ID in ID. Depth stops at 50 so a cyclic
    ''' assignment ends instead of recursing forever; duplicates may be added and are harmless
    ''' inside NOT IN.
    ''' </summary>
    Private Sub GetHierarchy(ByRef Roles As List(Of String), ByVal RoleID As Int32, ByVal Level As Int32)
        If IsNothing(Roles) Then
            Roles = New List(Of String)
        End If

        If Level < 50 Then
            Dim role As RoleIdentity = context.RoleIdentities.Where(Function(r) r.ID = RoleID).FirstOrDefault

            If Not IsNothing(role) Then

                logger.Trace("Adding Role {0} ({1}) to Hierarchy.", role.Role, role.ID)
                ' The If keeps Replace from being called on a Nothing role name.
                Roles.Add(String.Format("'{0}'", If(role.Role Is Nothing, role.Role, role.Role.Replace("'", "''"))))

                'Get assigned roles to the current role
                Dim subroles As List(Of Settings_Role) = (From sr As Settings_Role In context.Settings_Roles _
                        Where sr.Role = role.Role And sr.Type = "R").ToList()

                For Each subrole As Settings_Role In subroles
                    logger.Trace("Role {0} ({1}) is assigned to Role {2}. Evaluating parent level.", role.Role, role.ID, subrole.ID)
                    GetHierarchy(Roles, subrole.ID, Level + 1)
                Next

            Else
                logger.Error("Supplied Role {0} is not availabe in the database.", RoleID)
            End If
        Else
            logger.Error("Current Role Hierarchy Level exceeds 50. Possibly Loop configured. Skipping further processing at Role {0}.", RoleID)
        End If
    End Sub

    Public Function GetRoleHierarchy() As List(Of RoleHierarchyModel)
        ' Recursive CTE. Roots are roles never assigned under another role, with level 0 and
        ' parent 0. Each step joins a child role by name to a Type "R" row whose ID is the parent.
        ' A role under two parents yields two rows, and roles that exist only inside a cycle are
        ' never reached from a root.
        Dim HierarchySQL As String = "With RoleHierarchy(RoleID, RoleName, ParentRoleID, [Level]) AS ( "
        HierarchySQL = HierarchySQL & "SELECT dbo.RoleIdentity.ID AS RoleID, dbo.RoleIdentity.Role AS RoleName, 0 AS ParentRoleID, 0 as [Level] "
        HierarchySQL = HierarchySQL & "FROM dbo.RoleIdentity LEFT OUTER JOIN dbo.Settings_Roles ON dbo.RoleIdentity.Role = dbo.Settings_Roles.Role AND dbo.Settings_Roles.Type = 'R' "
        HierarchySQL = HierarchySQL & "WHERE (dbo.Settings_Roles.ID IS NULL) "
        HierarchySQL = HierarchySQL & "UNION ALL "
        HierarchySQL = HierarchySQL & "SELECT dbo.RoleIdentity.ID AS RoleID, dbo.RoleIdentity.Role AS RoleName, dbo.Settings_Roles.ID AS ParentRoleID, RoleHierarchy.Level + 1 as [Level] "
        HierarchySQL = HierarchySQL & "FROM dbo.RoleIdentity INNER JOIN dbo.Settings_Roles ON dbo.RoleIdentity.Role = dbo.Settings_Roles.Role AND dbo.Settings_Roles.Type = 'R' "
        HierarchySQL = HierarchySQL & "INNER JOIN RoleHierarchy ON RoleHierarchy.RoleID = dbo.Settings_Roles.ID WHERE RoleHierarchy.Level < 50 ) "
        HierarchySQL = HierarchySQL & "SELECT DISTINCT * FROM RoleHierarchy"

        Dim OriginalHierarchyList As List(Of RoleHierarchyModel) = context.ExecuteStoreQuery(Of RoleHierarchyModel)(HierarchySQL).ToList
        Dim RoleHierarchyList As New List(Of RoleHierarchyModel)

        ' Parent 0 marks a root, so this assumes no role has ID 0.
        For Each role As RoleHierarchyModel In OriginalHierarchyList.Where(Function(r) r.ParentRoleID = 0)
            role.Roles = GetChilden(OriginalHierarchyList, role)
            RoleHierarchyList.Add(role)
        Next

        Return RoleHierarchyList

    End Function

    Private Function GetChilden(ByRef OriginalList As List(Of RoleHierarchyModel), ByVal CurrentElement As RoleHierarchyModel) As List(Of RoleHierarchyModel)
        Dim ChildelList As New List(Of RoleHierarchyModel)

        For Each role As RoleHierarchyModel In OriginalList.Where(Function(o) o.ParentRoleID = CurrentElement.RoleID AndAlso o.Level = CurrentElement.Level + 1)
            role.Roles = GetChilden(OriginalList, role)
            ChildelList.Add(role)
        Next

        Return ChildelList
    End Function

    Private Function CreateHierarchy(ByRef OriginalList As List(Of RoleHierarchyModel), ByVal CurrentElement As RoleHierarchyModel, ByVal Result As List(Of RoleHierarchyModel))

    End Function

    Public Function Add(Role As RoleIdentity) As RoleIdentity
        logger.Debug("Adding new Role.")
        context.AddToRoleIdentities(Role)
        context.SaveChanges()
        Return Role
    End Function

    Public Function Update(ByVal Role As RoleIdentity) As RoleIdentity
        Try

            ' Loads the stored entity so ApplyCurrentValues can find an attached entity with the
            ' same key to copy values onto.
            Dim origRole As RoleIdentity = context.RoleIdentities.Where(Function(r) r.ID = Role.ID).FirstOrDefault
            context.ApplyCurrentValues("RoleIdentities", Role)
            context.SaveChanges()

            Return Role

        Catch ex As Exception
            ' Errors are traced and passed on to the caller.
            Trace.WriteLine(ex.Message & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""))
            Throw
        End Try
    End Function

    Public Function Delete(ByVal RoleID As Int32) As Boolean
        Dim RoleChildsToDelete As List(Of Settings_Role)
        Dim RoleIsDeleted As Boolean = False

        Dim RoleToDelete As RoleIdentity = context.RoleIdentities.Where(Function(r) r.ID = RoleID).FirstOrDefault
        If Not RoleToDelete Is Nothing Then

            'Check whether role itself is assigned to other roles and needs to be deleted there, too

            RoleChildsToDelete = (From sr As Settings_Role In context.Settings_Roles _
                           Where sr.Role = RoleToDelete.Role).ToList()

            'Kill all roles assigned to this one
            For Each role As Settings_Role In RoleChildsToDelete
                context.DeleteObject(role)
            Next

            'Finally kill myself
            context.DeleteObject(RoleToDelete)

            ' A single SaveChanges removes the assignments and the role together. False is
            ' returned only when the ID is not found.
            context.SaveChanges()

            'All done.
            RoleIsDeleted = True
        End If

        Return RoleIsDeleted
    End Function
#End Region
#End Region

End Class
