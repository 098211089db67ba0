' Defines MDTEntities, the Entity Framework ObjectContext through which the model's entities are
' queried, change-tracked and saved. Every constructor fixes the default container name
' MDTEntities, differs only in how the connection is supplied, and then turns lazy loading on.
' Each entity set is exposed as an ObjectSet property that is created on first read and cached in
' a private field. Each AddTo method queues a new entity in the set of the same name, so the next
' SaveChanges inserts it. The set-name strings in CreateObjectSet and AddObject must agree with
' each other and with the container; a misspelling compiles but fails at run time.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic

Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Xml.Serialization

''' <summary>
''' Entities read through or added to one instance are tracked only by that instance. Entity
''' Framework refuses to attach an entity to a second context while another context still tracks it.
''' </summary>
Public Class MDTEntities
    Inherits ObjectContext
    ''' <summary>
    ''' "name=MDTEntities" tells Entity Framework to look up the connection string named MDTEntities
    ''' in the application configuration. Creating the context fails if that entry is missing.
    ''' </summary>
    Public Sub New()
        MyBase.New("name=MDTEntities", "MDTEntities")
        ' This is set in all three constructors, so the behaviour does not depend on which one is
        ' used. With it False, AccessRole.Group would stay Nothing and Users_AccessRoles empty
        ' until they are loaded explicitly with Load or Include.
        Me.ContextOptions.LazyLoadingEnabled = True
    End Sub

    ''' <summary>
    ''' connectionString must be a full entity connection string carrying metadata, provider and
    ''' provider connection string, or the "name=..." form. The second argument still fixes the
    ''' container name.
    ''' </summary>
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString, "MDTEntities")
        Me.ContextOptions.LazyLoadingEnabled = True
    End Sub

    ''' <summary>
    ''' The supplied EntityConnection must carry metadata that defines the MDTEntities container.
    ''' </summary>
    Public Sub New(ByVal connection As System.Data.EntityClient.EntityConnection)
        MyBase.New(connection, "MDTEntities")
        Me.ContextOptions.LazyLoadingEnabled = True
    End Sub

    ''' <summary>
    ''' CreateObjectSet binds the entity set "AccessRoles" in the default container. Queries built
    ''' from the returned set run against the database when enumerated, and the AccessRole objects
    ''' they return are tracked by this context.
    ''' </summary>
    Public ReadOnly Property AccessRoles() As ObjectSet(Of AccessRole)
        Get
            ' The field starts as Nothing; the first read creates the set and every later read
            ' returns that same instance. The check and assignment are not synchronized.
            If Me._AccessRoles Is Nothing Then
                Me._AccessRoles = CreateObjectSet(Of AccessRole)("AccessRoles")
            End If
            Return Me._AccessRoles
        End Get
    End Property
    Private _AccessRoles As ObjectSet(Of AccessRole)

    Public ReadOnly Property Categories() As ObjectSet(Of Category)
        Get
            If Me._Categories Is Nothing Then
                Me._Categories = CreateObjectSet(Of Category)("Categories")
            End If
            Return Me._Categories
        End Get
    End Property
    Private _Categories As ObjectSet(Of Category)

    Public ReadOnly Property Categories_Groups() As ObjectSet(Of Categories_Groups)
        Get
            If Me._Categories_Groups Is Nothing Then
                Me._Categories_Groups = CreateObjectSet(Of Categories_Groups)("Categories_Groups")
            End If
            Return Me._Categories_Groups
        End Get
    End Property
    Private _Categories_Groups As ObjectSet(Of Categories_Groups)

    Public ReadOnly Property ComputerIdentities() As ObjectSet(Of ComputerIdentity)
        Get
            If Me._ComputerIdentities Is Nothing Then
                Me._ComputerIdentities = CreateObjectSet(Of ComputerIdentity)("ComputerIdentities")
            End If
            Return Me._ComputerIdentities
        End Get
    End Property
    Private _ComputerIdentities As ObjectSet(Of ComputerIdentity)

    Public ReadOnly Property Groups() As ObjectSet(Of Group)
        Get
            If Me._Groups Is Nothing Then
                Me._Groups = CreateObjectSet(Of Group)("Groups")
            End If
            Return Me._Groups
        End Get
    End Property
    Private _Groups As ObjectSet(Of Group)

    Public ReadOnly Property ListEntries() As ObjectSet(Of ListEntry)
        Get
            If Me._ListEntries Is Nothing Then
                Me._ListEntries = CreateObjectSet(Of ListEntry)("ListEntries")
            End If
            Return Me._ListEntries
        End Get
    End Property
    Private _ListEntries As ObjectSet(Of ListEntry)

    Public ReadOnly Property Lists() As ObjectSet(Of List)
        Get
            If Me._Lists Is Nothing Then
                Me._Lists = CreateObjectSet(Of List)("Lists")
            End If
            Return Me._Lists
        End Get
    End Property
    Private _Lists As ObjectSet(Of List)

    Public ReadOnly Property LocationIdentities() As ObjectSet(Of LocationIdentity)
        Get
            If Me._LocationIdentities Is Nothing Then
                Me._LocationIdentities = CreateObjectSet(Of LocationIdentity)("LocationIdentities")
            End If
            Return Me._LocationIdentities
        End Get
    End Property
    Private _LocationIdentities As ObjectSet(Of LocationIdentity)

    ''' <summary>
    ''' As with every set here, the string passed to CreateObjectSet is the entity set name in the
    ''' container, not the CLR type name. Here the set name is the plural of
    ''' LocationIdentity_DefaultGateway.
    ''' </summary>
    Public ReadOnly Property LocationIdentity_DefaultGateways() As ObjectSet(Of LocationIdentity_DefaultGateway)
        Get
            If Me._LocationIdentity_DefaultGateways Is Nothing Then
                Me._LocationIdentity_DefaultGateways = CreateObjectSet(Of LocationIdentity_DefaultGateway)("LocationIdentity_DefaultGateways")
            End If
            Return Me._LocationIdentity_DefaultGateways
        End Get
    End Property
    Private _LocationIdentity_DefaultGateways As ObjectSet(Of LocationIdentity_DefaultGateway)

    Public ReadOnly Property MakeModelIdentities() As ObjectSet(Of MakeModelIdentity)
        Get
            If Me._MakeModelIdentities Is Nothing Then
                Me._MakeModelIdentities = CreateObjectSet(Of MakeModelIdentity)("MakeModelIdentities")
            End If
            Return Me._MakeModelIdentities
        End Get
    End Property
    Private _MakeModelIdentities As ObjectSet(Of MakeModelIdentity)

    Public ReadOnly Property RoleIdentities() As ObjectSet(Of RoleIdentity)
        Get
            If Me._RoleIdentities Is Nothing Then
                Me._RoleIdentities = CreateObjectSet(Of RoleIdentity)("RoleIdentities")
            End If
            Return Me._RoleIdentities
        End Get
    End Property
    Private _RoleIdentities As ObjectSet(Of RoleIdentity)

    Public ReadOnly Property RoleMappings() As ObjectSet(Of RoleMapping)
        Get
            If Me._RoleMappings Is Nothing Then
                Me._RoleMappings = CreateObjectSet(Of RoleMapping)("RoleMappings")
            End If
            Return Me._RoleMappings
        End Get
    End Property
    Private _RoleMappings As ObjectSet(Of RoleMapping)

    Public ReadOnly Property Settings_Administrators() As ObjectSet(Of Settings_Administrator)
        Get
            If Me._Settings_Administrators Is Nothing Then
                Me._Settings_Administrators = CreateObjectSet(Of Settings_Administrator)("Settings_Administrators")
            End If
            Return Me._Settings_Administrators
        End Get
    End Property
    Private _Settings_Administrators As ObjectSet(Of Settings_Administrator)

    Public ReadOnly Property Settings_Applications() As ObjectSet(Of Settings_Application)
        Get
            If Me._Settings_Applications Is Nothing Then
                Me._Settings_Applications = CreateObjectSet(Of Settings_Application)("Settings_Applications")
            End If
            Return Me._Settings_Applications
        End Get
    End Property
    Private _Settings_Applications As ObjectSet(Of Settings_Application)

    Public ReadOnly Property Settings_Categories() As ObjectSet(Of Settings_Category)
        Get
            If Me._Settings_Categories Is Nothing Then
                Me._Settings_Categories = CreateObjectSet(Of Settings_Category)("Settings_Categories")
            End If
            Return Me._Settings_Categories
        End Get
    End Property
    Private _Settings_Categories As ObjectSet(Of Settings_Category)

    Public ReadOnly Property Settings_Packages() As ObjectSet(Of Settings_Package)
        Get
            If Me._Settings_Packages Is Nothing Then
                Me._Settings_Packages = CreateObjectSet(Of Settings_Package)("Settings_Packages")
            End If
            Return Me._Settings_Packages
        End Get
    End Property
    Private _Settings_Packages As ObjectSet(Of Settings_Package)

    Public ReadOnly Property Settings_Roles() As ObjectSet(Of Settings_Role)
        Get
            If Me._Settings_Roles Is Nothing Then
                Me._Settings_Roles = CreateObjectSet(Of Settings_Role)("Settings_Roles")
            End If
            Return Me._Settings_Roles
        End Get
    End Property
    Private _Settings_Roles As ObjectSet(Of Settings_Role)

    Public ReadOnly Property Users() As ObjectSet(Of User)
        Get
            If Me._Users Is Nothing Then
                Me._Users = CreateObjectSet(Of User)("Users")
            End If
            Return Me._Users
        End Get
    End Property
    Private _Users As ObjectSet(Of User)

    ''' <summary>
    ''' This set holds the same AccessRoleMember type that AccessRole.Users_AccessRoles returns.
    ''' Adding a member through AddToAccessRoleMembers or through that collection both lead to an
    ''' insert on SaveChanges.
    ''' </summary>
    Public ReadOnly Property AccessRoleMembers() As ObjectSet(Of AccessRoleMember)
        Get
            If Me._AccessRoleMembers Is Nothing Then
                Me._AccessRoleMembers = CreateObjectSet(Of AccessRoleMember)("AccessRoleMembers")
            End If
            Return Me._AccessRoleMembers
        End Get
    End Property
    Private _AccessRoleMembers As ObjectSet(Of AccessRoleMember)

    Public ReadOnly Property CoreSettings() As ObjectSet(Of CoreSetting)
        Get
            If Me._CoreSettings Is Nothing Then
                Me._CoreSettings = CreateObjectSet(Of CoreSetting)("CoreSettings")
            End If
            Return Me._CoreSettings
        End Get
    End Property
    Private _CoreSettings As ObjectSet(Of CoreSetting)

    Public ReadOnly Property SCCMSites() As ObjectSet(Of SCCMSite)
        Get
            If Me._SCCMSites Is Nothing Then
                Me._SCCMSites = CreateObjectSet(Of SCCMSite)("SCCMSites")
            End If
            Return Me._SCCMSites
        End Get
    End Property
    Private _SCCMSites As ObjectSet(Of SCCMSite)

    Public ReadOnly Property LocationIdentity_ADSites() As ObjectSet(Of LocationIdentity_ADSite)
        Get
            If Me._LocationIdentity_ADSites Is Nothing Then
                Me._LocationIdentity_ADSites = CreateObjectSet(Of LocationIdentity_ADSite)("LocationIdentity_ADSites")
            End If
            Return Me._LocationIdentity_ADSites
        End Get
    End Property
    Private _LocationIdentity_ADSites As ObjectSet(Of LocationIdentity_ADSite)

    Public ReadOnly Property ADSites() As ObjectSet(Of ADSite)
        Get
            If Me._ADSites Is Nothing Then
                Me._ADSites = CreateObjectSet(Of ADSite)("ADSites")
            End If
            Return Me._ADSites
        End Get
    End Property
    Private _ADSites As ObjectSet(Of ADSite)

    ''' <summary>
    ''' This set of Application entities is unrelated to AccessRole.Applications, which is a
    ''' nullable byte on a single role.
    ''' </summary>
    Public ReadOnly Property Applications() As ObjectSet(Of Application)
        Get
            If Me._Applications Is Nothing Then
                Me._Applications = CreateObjectSet(Of Application)("Applications")
            End If
            Return Me._Applications
        End Get
    End Property
    Private _Applications As ObjectSet(Of Application)

    ''' <summary>
    ''' AddObject places the entity in the Added state under "AccessRoles", and nothing is written
    ''' until SaveChanges. Detached objects reachable through its navigation properties are added
    ''' with it. For example, AddToAccessRoles(AccessRole.CreateAccessRole(5)) followed by
    ''' SaveChanges inserts a role with ID 5 and every nullable property Nothing.
    ''' </summary>
    Public Sub AddToAccessRoles(ByVal accessRole As AccessRole)
        MyBase.AddObject("AccessRoles", accessRole)
    End Sub

    Public Sub AddToCategories(ByVal category As Category)
        MyBase.AddObject("Categories", category)
    End Sub

    Public Sub AddToCategories_Groups(ByVal categories_Groups As Categories_Groups)
        MyBase.AddObject("Categories_Groups", categories_Groups)
    End Sub

    Public Sub AddToComputerIdentities(ByVal computerIdentity As ComputerIdentity)
        MyBase.AddObject("ComputerIdentities", computerIdentity)
    End Sub

    Public Sub AddToGroups(ByVal group As Group)
        MyBase.AddObject("Groups", group)
    End Sub

    Public Sub AddToListEntries(ByVal listEntry As ListEntry)
        MyBase.AddObject("ListEntries", listEntry)
    End Sub

    Public Sub AddToLists(ByVal list As List)
        MyBase.AddObject("Lists", list)
    End Sub

    Public Sub AddToLocationIdentities(ByVal locationIdentity As LocationIdentity)
        MyBase.AddObject("LocationIdentities", locationIdentity)
    End Sub

    ''' <summary>
    ''' The string literal is the only thing linking this method to the
    ''' LocationIdentity_DefaultGateways set read above. Renaming one without the other breaks at
    ''' run time, not at compile time.
    ''' </summary>
    Public Sub AddToLocationIdentity_DefaultGateways(ByVal locationIdentity_DefaultGateway As LocationIdentity_DefaultGateway)
        MyBase.AddObject("LocationIdentity_DefaultGateways", locationIdentity_DefaultGateway)
    End Sub

    Public Sub AddToMakeModelIdentities(ByVal makeModelIdentity As MakeModelIdentity)
        MyBase.AddObject("MakeModelIdentities", makeModelIdentity)
    End Sub

    Public Sub AddToRoleIdentities(ByVal roleIdentity As RoleIdentity)
        MyBase.AddObject("RoleIdentities", roleIdentity)
    End Sub

    Public Sub AddToRoleMappings(ByVal roleMapping As RoleMapping)
        MyBase.AddObject("RoleMappings", roleMapping)
    End Sub

    Public Sub AddToSettings_Administrators(ByVal settings_Administrator As Settings_Administrator)
        MyBase.AddObject("Settings_Administrators", settings_Administrator)
    End Sub

    Public Sub AddToSettings_Applications(ByVal settings_Application As Settings_Application)
        MyBase.AddObject("Settings_Applications", settings_Application)
    End Sub

    Public Sub AddToSettings_Categories(ByVal settings_Category As Settings_Category)
        MyBase.AddObject("Settings_Categories", settings_Category)
    End Sub

    Public Sub AddToSettings_Packages(ByVal settings_Package As Settings_Package)
        MyBase.AddObject("Settings_Packages", settings_Package)
    End Sub

    Public Sub AddToSettings_Roles(ByVal settings_Role As Settings_Role)
        MyBase.AddObject("Settings_Roles", settings_Role)
    End Sub

    Public Sub AddToUsers(ByVal user As User)
        MyBase.AddObject("Users", user)
    End Sub

    ''' <summary>
    ''' Use this, rather than AddToAccessRoles, for member entries; each AddTo method accepts only
    ''' its own entity type.
    ''' </summary>
    Public Sub AddToAccessRoleMembers(ByVal accessRoleMember As AccessRoleMember)
        MyBase.AddObject("AccessRoleMembers", accessRoleMember)
    End Sub

    Public Sub AddToCoreSettings(ByVal coreSetting As CoreSetting)
        MyBase.AddObject("CoreSettings", coreSetting)
    End Sub

    Public Sub AddToSCCMSites(ByVal sCCMSite As SCCMSite)
        MyBase.AddObject("SCCMSites", sCCMSite)
    End Sub

    Public Sub AddToLocationIdentity_ADSites(ByVal locationIdentity_ADSite As LocationIdentity_ADSite)
        MyBase.AddObject("LocationIdentity_ADSites", locationIdentity_ADSite)
    End Sub

    Public Sub AddToADSites(ByVal aDSite As ADSite)
        MyBase.AddObject("ADSites", aDSite)
    End Sub

    ''' <summary>
    ''' As with the other AddTo methods, AddObject rejects Nothing. It also rejects an entity that
    ''' another context is still tracking.
    ''' </summary>
    Public Sub AddToApplications(ByVal application As Application)
        MyBase.AddObject("Applications", application)
    End Sub

End Class
