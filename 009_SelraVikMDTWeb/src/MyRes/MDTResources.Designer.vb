Option Strict On
Option Explicit On

Imports System

Namespace MyRes

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Public Class MDTResources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SelraVik.MDT.Web.MyRes.MDTResources", GetType(MDTResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Administrators.
        ''' </summary>
        Public Shared ReadOnly Property Administrators() As String
            Get
                Return ResourceManager.GetString("Administrators", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Applications.
        ''' </summary>
        Public Shared ReadOnly Property Applications() As String
            Get
                Return ResourceManager.GetString("Applications", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Asset tag.
        ''' </summary>
        Public Shared ReadOnly Property AssetTag() As String
            Get
                Return ResourceManager.GetString("AssetTag", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Cancel.
        ''' </summary>
        Public Shared ReadOnly Property Cancel() As String
            Get
                Return ResourceManager.GetString("Cancel", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Computer.
        ''' </summary>
        Public Shared ReadOnly Property Computer() As String
            Get
                Return ResourceManager.GetString("Computer", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Default.
        ''' </summary>
        Public Shared ReadOnly Property [Default]() As String
            Get
                Return ResourceManager.GetString("Default", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Description.
        ''' </summary>
        Public Shared ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Details.
        ''' </summary>
        Public Shared ReadOnly Property Details() As String
            Get
                Return ResourceManager.GetString("Details", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Enhanced security.
        ''' </summary>
        Public Shared ReadOnly Property EnhancedSecurity() As String
            Get
                Return ResourceManager.GetString("EnhancedSecurity", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to First name.
        ''' </summary>
        Public Shared ReadOnly Property Firstname() As String
            Get
                Return ResourceManager.GetString("Firstname", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Gateways.
        ''' </summary>
        Public Shared ReadOnly Property Gateways() As String
            Get
                Return ResourceManager.GetString("Gateways", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Group.
        ''' </summary>
        Public Shared ReadOnly Property Group() As String
            Get
                Return ResourceManager.GetString("Group", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to ID.
        ''' </summary>
        Public Shared ReadOnly Property ID() As String
            Get
                Return ResourceManager.GetString("ID", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Use integrated security (the application pool account).
        ''' </summary>
        Public Shared ReadOnly Property IntegratedSecurityLong() As String
            Get
                Return ResourceManager.GetString("IntegratedSecurityLong", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Last name.
        ''' </summary>
        Public Shared ReadOnly Property Lastname() As String
            Get
                Return ResourceManager.GetString("Lastname", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Location.
        ''' </summary>
        Public Shared ReadOnly Property Location() As String
            Get
                Return ResourceManager.GetString("Location", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to MAC address.
        ''' </summary>
        Public Shared ReadOnly Property MacAddress() As String
            Get
                Return ResourceManager.GetString("MacAddress", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Make.
        ''' </summary>
        Public Shared ReadOnly Property Make() As String
            Get
                Return ResourceManager.GetString("Make", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Make and model.
        ''' </summary>
        Public Shared ReadOnly Property MakeModel() As String
            Get
                Return ResourceManager.GetString("MakeModel", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to MDT database name.
        ''' </summary>
        Public Shared ReadOnly Property MDTDBName() As String
            Get
                Return ResourceManager.GetString("MDTDBName", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to MDT database password.
        ''' </summary>
        Public Shared ReadOnly Property MDTDBPassword() As String
            Get
                Return ResourceManager.GetString("MDTDBPassword", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to MDT database server.
        ''' </summary>
        Public Shared ReadOnly Property MDTDBServer() As String
            Get
                Return ResourceManager.GetString("MDTDBServer", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to MDT database username.
        ''' </summary>
        Public Shared ReadOnly Property MDTDBUsername() As String
            Get
                Return ResourceManager.GetString("MDTDBUsername", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Model.
        ''' </summary>
        Public Shared ReadOnly Property ModelName() As String
            Get
                Return ResourceManager.GetString("ModelName", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Multiple.
        ''' </summary>
        Public Shared ReadOnly Property Multiple() As String
            Get
                Return ResourceManager.GetString("Multiple", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Name.
        ''' </summary>
        Public Shared ReadOnly Property Name() As String
            Get
                Return ResourceManager.GetString("Name", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to New administrator.
        ''' </summary>
        Public Shared ReadOnly Property NewAdministrator() As String
            Get
                Return ResourceManager.GetString("NewAdministrator", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to New application.
        ''' </summary>
        Public Shared ReadOnly Property NewApplication() As String
            Get
                Return ResourceManager.GetString("NewApplication", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to New package.
        ''' </summary>
        Public Shared ReadOnly Property NewPackage() As String
            Get
                Return ResourceManager.GetString("NewPackage", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to New role.
        ''' </summary>
        Public Shared ReadOnly Property NewRole() As String
            Get
                Return ResourceManager.GetString("NewRole", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Current administrator.
        ''' </summary>
        Public Shared ReadOnly Property OldAdministrator() As String
            Get
                Return ResourceManager.GetString("OldAdministrator", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Current application.
        ''' </summary>
        Public Shared ReadOnly Property OldApplication() As String
            Get
                Return ResourceManager.GetString("OldApplication", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Current package.
        ''' </summary>
        Public Shared ReadOnly Property OldPackage() As String
            Get
                Return ResourceManager.GetString("OldPackage", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Current role.
        ''' </summary>
        Public Shared ReadOnly Property OldRole() As String
            Get
                Return ResourceManager.GetString("OldRole", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Packages.
        ''' </summary>
        Public Shared ReadOnly Property Packages() As String
            Get
                Return ResourceManager.GetString("Packages", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Role.
        ''' </summary>
        Public Shared ReadOnly Property Role() As String
            Get
                Return ResourceManager.GetString("Role", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Roles.
        ''' </summary>
        Public Shared ReadOnly Property Roles() As String
            Get
                Return ResourceManager.GetString("Roles", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Save.
        ''' </summary>
        Public Shared ReadOnly Property Save() As String
            Get
                Return ResourceManager.GetString("Save", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Serial number.
        ''' </summary>
        Public Shared ReadOnly Property SerialNumber() As String
            Get
                Return ResourceManager.GetString("SerialNumber", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Settings.
        ''' </summary>
        Public Shared ReadOnly Property Settings() As String
            Get
                Return ResourceManager.GetString("Settings", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Type.
        ''' </summary>
        Public Shared ReadOnly Property Type() As String
            Get
                Return ResourceManager.GetString("Type", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to Username.
        ''' </summary>
        Public Shared ReadOnly Property Username() As String
            Get
                Return ResourceManager.GetString("Username", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to UUID.
        ''' </summary>
        Public Shared ReadOnly Property UUID() As String
            Get
                Return ResourceManager.GetString("UUID", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
