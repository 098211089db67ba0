' Decides what a signed-in user may do with an identity record, using user and access-role data
' from the MDT database. Every public check follows the same order: with enhanced security off
' everyone gets full rights, and an unauthenticated or unknown user gets nothing. An admin is
' granted full rights; otherwise the access bits of every role matching the identity and user are
' ORed together. HasAccess tests one configuration area against a requested level, and
' GetAccessLevelSet returns the merged bits for all areas plus a group ID. Database failures are
' logged, flagged through Utilities.SetDatabaseWarning and reported to Elmah instead of being
' thrown.
Imports System.Security.Principal

Imports MDTModel = SelraVik.MDT.Model
Imports NLog


Public Class AccessService

    ''' <summary>
    ''' The default constructor builds both repositories from the same Entity Framework connection
    ''' string; the second constructor lets callers supply their own instances.
    ''' </summary>
    Private _AccessRoleRepository As MDTModel.AccessRoleRepository
    Private _UserRepository As MDTModel.UserRepository

    Private logger As Logger = LogManager.GetCurrentClassLogger

    Public Sub New()
        Dim con As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)

        _AccessRoleRepository = New MDTModel.AccessRoleRepository(con)
        _UserRepository = New MDTModel.UserRepository(con)
    End Sub

    Public Sub New(AccessRoleRepository As MDTModel.AccessRoleRepository, UserRepository As MDTModel.UserRepository)
        _AccessRoleRepository = AccessRoleRepository
        _UserRepository = UserRepository
    End Sub

    ''' <summary>
    ''' Returns True only when the user's combined level for ConfigurationType holds no Deny bit and
    ''' shares at least one bit with AccessLevel. When the database lookup throws, the Catch block
    ''' ends without a Return, so the function yields False, the Boolean default.
    ''' </summary>
    Public Function HasAccess(User As IPrincipal, IdentityType As String, IdentityID As Integer, ConfigurationType As ConfigurationType, AccessLevel As AccessLevel) As Boolean
        Dim _User As MDTModel.User
        Dim _AccessRoles As List(Of MDTModel.AccessRole)
        Dim _GroupAccessLevel As AccessLevel

        If Not Utilities.EnhancedSecurity() Then
            logger.Debug("No enhanced Security configured. Everyone has Full Access")
            Return True
        End If

        If User Is Nothing OrElse Not User.Identity.IsAuthenticated OrElse User.Identity.Name = "" Then
            logger.Warn("User is not authenticated. Can't validate permission. Deny Access!")
            Return False
        End If

        Try
            _User = _UserRepository.Get(User.Identity.Name)
            If _User Is Nothing Then
                logger.Warn("Unable to get current Userinfo. Deny Access!")
                Return False
            End If

            If _User.IsAdmin = True Then
                logger.Debug("User is Admin and has Full Access.")
                Return True
            End If

            ' Only the first character of IdentityType reaches the repository, so for example
            ' "Computer" and "C" select the same roles.
            _AccessRoles = _AccessRoleRepository.Get(Left(IdentityType, 1), IdentityID, _User.ID).ToList
            _GroupAccessLevel = GetAccessLevel(_AccessRoles, ConfigurationType)

            ' A combined level that holds Deny refuses access. Otherwise access is granted when
            ' the combined level shares any of Read, Write, Create or Delete with the requested
            ' level. Example: combined Read Or Write (3) and requested Write (2) give 3 And 2,
            ' which is 2, so True.
            If (_GroupAccessLevel And AccessLevel.Deny) = 0 AndAlso (_GroupAccessLevel And AccessLevel) <> 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            logger.Error("Exception happend while getting User and AccessRole information. Check the Database configuration and version!")
            logger.ErrorException("Exception happend while getting User and AccessRole information.", ex)
            Utilities.SetDatabaseWarning()
            Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the per-area rights of the user on one identity. The set starts with every area at
    ''' None and Extended True, so an unauthenticated or unknown user receives that empty set. If
    ''' the database throws, whatever has been merged so far is returned.
    ''' </summary>
    Public Function GetAccessLevelSet(User As IPrincipal, IdentityType As String, IdentityID As Integer) As AccessLevelSet
        Dim _User As MDTModel.User
        Dim _AccessRoles As List(Of MDTModel.AccessRole)
        Dim _GroupAccessLevelSet As AccessLevelSet

        _GroupAccessLevelSet = New AccessLevelSet
        _GroupAccessLevelSet.IdentityType = IdentityType
        _GroupAccessLevelSet.IdentityID = IdentityID
        _GroupAccessLevelSet.Extended = True

        If Not Utilities.EnhancedSecurity() Then
            logger.Debug("No enhanced Security configured. Everyone has Full Access")
            _GroupAccessLevelSet = GetFullAccessLevelSet(IdentityType, IdentityID)
            ' GroupID -1 together with Extended False marks a set that came from the no-security
            ' shortcut, not from roles.
            _GroupAccessLevelSet.GroupID = -1
            _GroupAccessLevelSet.Extended = False
            Return _GroupAccessLevelSet
        End If

        If User Is Nothing OrElse Not User.Identity.IsAuthenticated OrElse User.Identity.Name = "" Then
            logger.Warn("User is not authenticated. Can't validate permission. Deny Access!")
            Return _GroupAccessLevelSet
        End If

        Try
            _User = _UserRepository.Get(User.Identity.Name)
            If _User Is Nothing Then
                logger.Warn("Unable to get current Userinfo. Deny Access!")
                Return _GroupAccessLevelSet
            End If

            If _User.IsAdmin = True Then
                logger.Debug("User is Admin and has Full Access.")
                ' For an admin the full set replaces the empty one, but execution continues into
                ' the role merge below. The admin's role bits are therefore still ORed on top of
                ' Read, Write, Create and Delete.
                _GroupAccessLevelSet = GetFullAccessLevelSet(IdentityType, IdentityID)
                If Utilities.EnhancedSecurity() Then
                    _GroupAccessLevelSet.Extended = True
                Else
                    _GroupAccessLevelSet.Extended = False
                End If
            End If

            _AccessRoles = _AccessRoleRepository.Get(Left(IdentityType, 1), IdentityID, _User.ID).ToList
            If _AccessRoles.Count > 0 Then
                'Using Foreach to avoid ticket #340127
                For Each _AccessRole As MDTModel.AccessRole In _AccessRoles
                    logger.Debug("Evaluate AccessRole {0}.", _AccessRole.Name)
                    ' Each area is ORed across all roles, with a missing value counted as None.
                    ' For example, Details of Read (1) in one role and Create (4) in another yield
                    ' 5.
                    _GroupAccessLevelSet.Details = _GroupAccessLevelSet.Details Or _AccessRole.Details.GetValueOrDefault(AccessLevel.None)
                    _GroupAccessLevelSet.Gateways = _GroupAccessLevelSet.Gateways Or _AccessRole.Gateways.GetValueOrDefault(AccessLevel.None)
                    _GroupAccessLevelSet.Settings = _GroupAccessLevelSet.Settings Or _AccessRole.Settings.GetValueOrDefault(AccessLevel.None)
                    _GroupAccessLevelSet.Applications = _GroupAccessLevelSet.Applications Or _AccessRole.Applications.GetValueOrDefault(AccessLevel.None)
                    _GroupAccessLevelSet.Roles = _GroupAccessLevelSet.Roles Or _AccessRole.Roles.GetValueOrDefault(AccessLevel.None)
                    _GroupAccessLevelSet.Packages = _GroupAccessLevelSet.Packages Or _AccessRole.Packages.GetValueOrDefault(AccessLevel.None)
                    _GroupAccessLevelSet.Administrators = _GroupAccessLevelSet.Administrators Or _AccessRole.Administrators.GetValueOrDefault(AccessLevel.None)

                    ' Both branches assign the role's GroupID. After the loop GroupID therefore
                    ' holds the value from the last role in list order whose Settings passes this
                    ' test, or stays 0 if none does.
                    If _AccessRole.Settings And True Then
                        If _GroupAccessLevelSet.GroupID = 0 Then
                            _GroupAccessLevelSet.GroupID = _AccessRole.GroupID
                        Else
                            If _AccessRole.Settings And True Then
                                _GroupAccessLevelSet.GroupID = _AccessRole.GroupID
                            End If
                        End If
                    End If
                Next

            End If
            Return _GroupAccessLevelSet

        Catch ex As Exception
            logger.Error("Exception happend while getting User and AccessRole information. Check the Database configuration and version!")
            logger.ErrorException("Exception happend while getting User and AccessRole information.", ex)
            Utilities.SetDatabaseWarning()
            Elmah.ErrorSignal.FromCurrentContext().Raise(ex)

        End Try

        Return _GroupAccessLevelSet
    End Function

    ''' <summary>
    ''' Merges one column, picked by ConfigurationType, across all roles with bitwise Or; null
    ''' values count as None and an unknown type contributes 0. Example: Read (1) and Write Or Deny
    ''' (18) give 19, which HasAccess refuses because Deny is present. An empty list gives None.
    ''' </summary>
    Private Function GetAccessLevel(AccessRoles As List(Of MDTModel.AccessRole), ConfigurationType As ConfigurationType) As AccessLevel
        Dim CurrentAccess As AccessLevel

        If AccessRoles.Count > 0 Then

            'Use ForEach instead of LINQ due to ticket #340127
            For Each AccessRole As MDTModel.AccessRole In AccessRoles
                Dim Value As Byte?
                Select Case ConfigurationType
                    Case ConfigurationType.Details
                        Value = AccessRole.Details
                    Case ConfigurationType.Settings
                        Value = AccessRole.Settings
                    Case ConfigurationType.Gateways
                        Value = AccessRole.Gateways
                    Case ConfigurationType.Applications
                        Value = AccessRole.Applications
                    Case ConfigurationType.Roles
                        Value = AccessRole.Roles
                    Case ConfigurationType.Packages
                        Value = AccessRole.Packages
                    Case ConfigurationType.Administrators
                        Value = AccessRole.Administrators
                    Case Else
                        Value = 0
                End Select
                CurrentAccess = CurrentAccess Or Value.GetValueOrDefault(AccessLevel.None)
            Next
        Else
            CurrentAccess = AccessLevel.None
        End If

        Return CurrentAccess
    End Function

    Private Function GetFullAccessLevelSet(IdentityType As String, IdentityID As Integer) As AccessLevelSet
        Dim AccessLevels As AccessLevel
        Dim _Access As AccessLevelSet

        _Access = New AccessLevelSet
        _Access.IdentityType = IdentityType
        _Access.IdentityID = IdentityID

        ' 1 Or 2 Or 4 Or 8 gives 15, every right except Deny. GroupID and Extended keep their
        ' defaults here, so callers set them afterwards.
        AccessLevels = AccessLevel.Read Or AccessLevel.Write Or AccessLevel.Create Or AccessLevel.Delete

        _Access.Details = AccessLevels
        _Access.Gateways = AccessLevels
        _Access.Settings = AccessLevels
        _Access.Applications = AccessLevels
        _Access.Roles = AccessLevels
        _Access.Packages = AccessLevels
        _Access.Administrators = AccessLevels

        Return _Access
    End Function

    ''' <summary>
    ''' Applies the same last-qualifying-role rule as the loop in GetAccessLevelSet. It returns 0
    ''' for an empty list or when no role qualifies.
    ''' </summary>
    Private Function GetGroupID(AccessRoles As List(Of MDTModel.AccessRole)) As Integer
        Dim GroupID As Integer
        Dim AccessRole As MDTModel.AccessRole

        If AccessRoles.Count > 0 Then
            GroupID = 0
            'Use ForEach instead of LINQ due to ticket #340127
            For Each AccessRole In AccessRoles
                If AccessRole.Settings And True Then
                    If GroupID = 0 Then
                        GroupID = AccessRole.GroupID
                        logger.Debug("Set current GroupID to {0}.", GroupID)
                    Else
                        If AccessRole.Settings And True Then
                            GroupID = AccessRole.GroupID
                        End If
                    End If
                End If
            Next
        End If

        Return GroupID
    End Function

    ''' <summary>
    ''' Non-admin users, unknown users and database failures all reach the final Return False. Only
    ''' a disabled enhanced security or a user flagged IsAdmin gives True.
    ''' </summary>
    Public Function UserIsAdmin(User As IPrincipal) As Boolean
        Dim _User As MDTModel.User

        If Not Utilities.EnhancedSecurity() Then
            logger.Debug("No enhanced Security configured. Everyone has Full Access")
            Return True
        End If

        If User Is Nothing OrElse Not User.Identity.IsAuthenticated OrElse User.Identity.Name = "" Then
            logger.Warn("User is not authenticated. Can't validate permission. Deny Access!")
            Return False
        End If

        Try
            _User = _UserRepository.Get(User.Identity.Name)
            If _User Is Nothing Then
                logger.Warn("Unable to get current Userinfo. Deny Access!")
                Return False
            End If

            If _User.IsAdmin = True Then
                logger.Debug("User is Admin and has Full Access.")
                Return True
            End If

        Catch ex As Exception
            logger.Error("Exception happend while getting User and AccessRole information. Check the Database configuration and version!")
            logger.ErrorException("Exception happend while getting User and AccessRole information.", ex)
            Utilities.SetDatabaseWarning()
            Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Values are single bits meant to be combined with Or. In HasAccess, Deny (16) overrides every
    ''' other bit, and a full grant is 15.
    ''' </summary>
    <Flags()>
    Public Enum AccessLevel As Integer
        None = 0
        Read = 1
        Write = 2
        Create = 4
        Delete = 8
        Deny = 16
    End Enum

    ''' <summary>
    ''' Selects which role column GetAccessLevel reads.
    ''' </summary>
    Public Enum ConfigurationType As Integer
        Details = 0
        Settings = 1
        Gateways = 2
        Applications = 3
        Roles = 4
        Packages = 5
        Administrators = 6
    End Enum

End Class
