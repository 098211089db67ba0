''' <summary>
''' Provides data access for AccessRoleMember entities, the links between users and access roles, on
''' an MDTEntities context that is either built from a connection string or supplied by the caller.
''' The read methods all build on the parameterless Get, which eagerly loads each member's User and
''' AccessRole and returns a deferred query. AddAccessRoleMember only marks changes in the context,
''' so SaveChanges must follow, while Delete and Update save at once. A member with Instance 0
''' covers every instance of a role, so adding one removes that user's per-instance entries for the
''' role.
''' </summary>
Public Class AccessRoleMemberRepository

    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger


    ''' <summary>
    ''' With an empty string only a warning is logged and the context stays Nothing; exceptions from
    ''' building the context are logged and rethrown.
    ''' </summary>
    Sub New(ByVal ConnectionString As String)
        'Setup Log
        logger = NLog.LogManager.GetCurrentClassLogger()

        Try
            If ConnectionString <> "" Then
                'Create MDT context
                logger.Debug("Creating new AccessRoleMember Repository")
                context = New MDTEntities(ConnectionString)
            Else
                'No ConnectionString supplied
                logger.Warn("No ConnectionString supplied. Cannot instantiate AccessRoleMember Repository.")
            End If
        Catch ex As Exception
            logger.ErrorException("Unhandled exception", ex)
            Throw
        End Try
        
    End Sub

    ''' <summary>
    ''' Unlike the string constructor, an exception here is logged at debug level and not rethrown.
    ''' </summary>
    Sub New(ByVal MDTContext As MDTEntities)

        'Setup Log
        logger = NLog.LogManager.GetCurrentClassLogger()

        Try
            If Not MDTContext Is Nothing Then
                'Create MDT context
                logger.Debug("Creating new AccessRoleMember Repository")
                context = MDTContext
            Else
                'No context supplied
                logger.Warn("No conxtext supplied. Cannot instantiate AccessRoleMember Repository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Nothing runs against the store until the result is enumerated, so callers' filters become
    ''' part of the same query.
    ''' </summary>
    Public Function [Get]() As IQueryable(Of AccessRoleMember)
        Return context.AccessRoleMembers.Include("User").Include("AccessRole")
    End Function

    Public Function [Get](ByVal AccessRoleMemberID As Integer) As AccessRoleMember
        ' Returns Nothing when no member has that ID.
        Return [Get]().Where(Function(a) a.ID = AccessRoleMemberID).FirstOrDefault
    End Function

    Public Function GetByUser(ByVal UserID As Integer) As IQueryable(Of AccessRoleMember)
        ' Zero and negative IDs raise ArgumentException instead of giving an empty query.
        If UserID > 0 Then
            'Search for Accessroles for this user
            Return [Get]().Where(Function(u) u.UserID = UserID)
        Else
            logger.Error("No valid UserID supplied")
            Throw New ArgumentException("No valid UserID supplied.", "UserID")
        End If
    End Function

    Public Function GetByAccessRole(ByVal AccessRoleID As Integer) As IQueryable(Of AccessRoleMember)
        If AccessRoleID > 0 Then
            'Search for members of this Accessrole
            Return [Get]().Where(Function(u) u.AccessRoleID = AccessRoleID)
        Else
            logger.Error("No valid AccessRoleID supplied")
            Throw New ArgumentException("No valid AccessRoleID supplied.", "AccessRoleID")
        End If
    End Function

    Public Function AddAccessRoleMember(ByVal AccessRoleID As Integer, ByVal UserID As Integer, ByVal Instance As Integer) As AccessRoleMember

        Dim _accessRoleMember As New AccessRoleMember

        If AccessRoleID > 0 AndAlso UserID > 0 Then
            ' An entry with the same instance or with Instance 0 blocks the add. For example, if
            ' user 5 holds role 3 with Instance 0, adding instance 2 finds it and nothing is
            ' added.
            Dim _existing = (From a In context.AccessRoleMembers Where (a.UserID = UserID And a.AccessRoleID = AccessRoleID) And (a.Instance = Instance Or a.Instance = 0)).FirstOrDefault

            ' If an entry exists, or either ID is not positive, the new object is returned without
            ' being added to the context.
            If _existing Is Nothing Then
                'Entry didn't exist yet.
                _accessRoleMember.AccessRoleID = AccessRoleID
                _accessRoleMember.UserID = UserID
                _accessRoleMember.Instance = Instance
                context.AddToAccessRoleMembers(_accessRoleMember)

                ' For example, adding Instance 0 for user 5 and role 3 while instances 1 and 2
                ' exist marks both for deletion.
                If _accessRoleMember.Instance = 0 Then
                    'Remove existing instance entries
                    Dim _instances = From a In context.AccessRoleMembers Where (a.UserID = UserID And a.AccessRoleID = AccessRoleID) And a.Instance > 0

                    ' ToList fetches the rows before any of them is deleted.
                    For Each _entry In _instances.ToList
                        'Found Instance entry. Mark for deletion
                        context.DeleteObject(_entry)
                    Next

                End If

            End If
        End If
        Return _accessRoleMember
    End Function

    Public Function Update(ByVal AccessRole As AccessRole) As AccessRole
        Try
            ' Loading the role attaches it to the context, giving ApplyCurrentValues a tracked
            ' entity with this key to copy the values onto.
            Dim _AccessRole = (From c In context.AccessRoles Where c.ID = AccessRole.ID).FirstOrDefault

            context.ApplyCurrentValues(Of AccessRole)("AccessRoles", AccessRole)
            context.SaveChanges()
            Return AccessRole
        Catch ex As Exception
            Trace.WriteLine(ex.Message + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""))
            Throw
        End Try
        ' Any failure is traced and passed on to the caller.
        Return Nothing
    End Function

    Public Function Delete(ByVal AccessRoleMemberID As Integer) As Boolean
        Dim _AccessRoleMember As AccessRoleMember
        Dim _success As Boolean = False

        _AccessRoleMember = (From a In context.AccessRoleMembers Where a.ID = AccessRoleMemberID).FirstOrDefault
        ' An unknown ID leaves the result False and saves nothing.
        If Not _AccessRoleMember Is Nothing Then
            context.DeleteObject(_AccessRoleMember)
            ' This saves every pending change in the context, not only this deletion.
            context.SaveChanges()
            _success = True
        End If

        Return _success
    End Function

    Public Function SaveChanges() As Boolean
        Dim _success As Boolean = False
        Try
            context.SaveChanges()
            _success = True
        Catch ex As Exception
            logger.ErrorException("Error saving changes", ex)
        End Try
        ' Returns False on any exception, and the exception is logged.
        Return _success
    End Function

    
End Class
