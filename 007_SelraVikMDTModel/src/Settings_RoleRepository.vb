''' <summary>
''' Manages role entries kept per identity, each keyed by Type, ID and Sequence, through an Entity
''' Framework context that is either created from a connection string or passed in. Add numbers a
''' new entry one past the highest Sequence of its identity. The key-based Edit and Delete overloads
''' look the entry up with the three-key Get and hand it on to change tracking and SaveChanges. The
''' Get overloads return deferred queries, so they run only when enumerated and need the context to
''' still be alive.
''' </summary>
Public Class Settings_RoleRepository
    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
    Public Sub New(ByVal ConnectionString As String)
        Try
            If ConnectionString <> "" Then
                logger.Debug("Creating new Settings_RoleRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate Settings_RoleRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try
    End Sub
    Public Sub New(ByVal MDTContext As MDTEntities)
        Try
            If MDTContext IsNot Nothing Then
                logger.Debug("Creating new Settings_AdministratorRepository")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate Settings_AdministratorRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub
    Public Function [Get]() As IQueryable(Of Settings_Role)
        Return context.Settings_Roles
    End Function
    Public Function [Get](ByVal IdentityType As Char, ByVal IdentityID As Integer) As IQueryable(Of Settings_Role)
        Return context.Settings_Roles.Where(Function(s) s.Type = IdentityType AndAlso s.ID = IdentityID)
    End Function
    Public Function [Get](ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Settings_Role
        ' FirstOrDefault gives Nothing when no entry has this key, and the Edit and Delete
        ' overloads rely on that.
        Return context.Settings_Roles.Where(Function(s) s.Type = IdentityType AndAlso s.ID = IdentityID AndAlso s.Sequence = Sequence).FirstOrDefault
    End Function
    ''' <summary>
    ''' Sequence starts at 0, so an identity's first entry gets 1. Otherwise it is the highest
    ''' existing value plus one; for example, 1 and 3 give 4, so gaps are not refilled.
    ''' </summary>
    Public Function Add(ByVal Settings_RoleToAdd As Settings_Role) As Settings_Role
        Dim Sequence As Integer

        If Settings_RoleToAdd IsNot Nothing Then
            ' Count is checked first because Max over no rows cannot produce an Integer and would
            ' throw.
            If context.Settings_Roles.Where(Function(s) s.Type = Settings_RoleToAdd.Type AndAlso s.ID = Settings_RoleToAdd.ID).Count > 0 Then
                Sequence = context.Settings_Roles.Where(Function(s) s.Type = Settings_RoleToAdd.Type AndAlso s.ID = Settings_RoleToAdd.ID).Max(Function(s) s.Sequence)
            End If

            Settings_RoleToAdd.Sequence = Sequence + 1

            context.AddToSettings_Roles(Settings_RoleToAdd)
            context.SaveChanges()

            Return Settings_RoleToAdd
        Else
            Return Nothing
        End If
    End Function
    Public Function Add(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Role As String) As Settings_Role
        Dim SettingToAdd As Settings_Role

        ' Only positive IDs are accepted; otherwise Nothing is returned without touching the
        ' database.
        If IdentityType <> "" AndAlso IdentityID > 0 Then
            SettingToAdd = New Settings_Role
            SettingToAdd.Type = IdentityType
            SettingToAdd.ID = IdentityID
            SettingToAdd.Role = Role

            Return Add(SettingToAdd)
        Else
            Return Nothing
        End If
    End Function
    Public Function Edit(ByVal Settings_RoleToEdit As Settings_Role) As Settings_Role

        If Settings_RoleToEdit IsNot Nothing Then
            ' ApplyCurrentValues copies the given object's values onto the entity with the same
            ' key already tracked in the Settings_Roles set, so that entry must have been loaded
            ' by this context.
            context.ApplyCurrentValues("Settings_Roles", Settings_RoleToEdit)
            context.SaveChanges()
            Return Settings_RoleToEdit
        Else
            Return Nothing
        End If

    End Function
    Public Function Edit(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Role As String) As Settings_Role
        Dim SettingToEdit As Settings_Role

        SettingToEdit = [Get](IdentityType, IdentityID, Sequence)

        If SettingToEdit IsNot Nothing Then
            SettingToEdit.Role = Role
            context.SaveChanges()
        End If

        Return SettingToEdit
    End Function
    ''' <summary>
    ''' The entry must belong to this context; any failure is logged and reported as False.
    ''' </summary>
    Public Function Delete(ByVal Settings_RoleToDelete As Settings_Role) As Boolean
        If Settings_RoleToDelete IsNot Nothing Then
            Try
                context.DeleteObject(Settings_RoleToDelete)
                context.SaveChanges()
            Catch ex As Exception
                logger.DebugException("Unhandled exception", ex)
                Return False
            End Try
            Return True
        Else
            ' Nothing in a Boolean function returns False.
            Return Nothing
        End If
    End Function
    Public Function Delete(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Boolean
        Dim SettingToDelete As Settings_Role

        ' Sequence must be positive, since Add numbers from 1; a missing entry also yields False.
        If IdentityType <> "" AndAlso IdentityID > 0 AndAlso Sequence > 0 Then
            SettingToDelete = [Get](IdentityType, IdentityID, Sequence)

            If SettingToDelete IsNot Nothing Then
                Return Delete(SettingToDelete)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
End Class
