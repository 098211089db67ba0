Option Strict On
Option Explicit On

Imports System
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Data.EntityClient
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Runtime.Serialization


<EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="SCCMSite"),  _
 Serializable(),  _
 DataContractAttribute(IsReference:=true)>  _
Public Class SCCMSite
    Inherits EntityObject
    
    #Region "Factory Method"
    
    '''<summary>
    '''Create a new SCCMSite object.
    '''</summary>
    '''<param name="siteCode">Initial value of SiteCode.</param>
    '''<param name="integratedSecurity">Initial value of IntegratedSecurity.</param>
    '''<param name="dBIntegratedSecurity">Initial value of DBIntegratedSecurity.</param>
    '''<param name="default">Initial value of Default.</param>
    '''<param name="updated">Initial value of Updated.</param>
    Public Shared Function CreateSCCMSite(siteCode As String, integratedSecurity As Boolean, dBIntegratedSecurity As Boolean, [default] As Boolean, updated As Date) As SCCMSite
        Dim newSite As SCCMSite = New SCCMSite()
        newSite.SiteCode = siteCode
        newSite.IntegratedSecurity = integratedSecurity
        newSite.DBIntegratedSecurity = dBIntegratedSecurity
        newSite.Default = [default]
        newSite.Updated = updated
        Return newSite
    End Function

    #End Region
    
    #Region "Primitive Properties"
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property SiteCode As String
        Get
            Return Me._SiteCode
        End Get
        Set
            If (Me._SiteCode <> value) Then
                Me.ReportPropertyChanging("SiteCode")
                Me._SiteCode = StructuralObject.SetValidValue(value, false)
                Me.ReportPropertyChanged("SiteCode")
            End If
        End Set
    End Property
    Private _SiteCode As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property SiteName As String
        Get
            Return Me._SiteName
        End Get
        Set
            Me.ReportPropertyChanging("SiteName")
            Me._SiteName = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("SiteName")
        End Set
    End Property
    Private _SiteName As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property ServerName As String
        Get
            Return Me._ServerName
        End Get
        Set
            Me.ReportPropertyChanging("ServerName")
            Me._ServerName = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("ServerName")
        End Set
    End Property
    Private _ServerName As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Username As String
        Get
            Return Me._Username
        End Get
        Set
            Me.ReportPropertyChanging("Username")
            Me._Username = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Username")
        End Set
    End Property
    Private _Username As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Password As String
        Get
            Return Me._Password
        End Get
        Set
            Me.ReportPropertyChanging("Password")
            Me._Password = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Password")
        End Set
    End Property
    Private _Password As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property IntegratedSecurity As Boolean
        Get
            Return Me._IntegratedSecurity
        End Get
        Set
            Me.ReportPropertyChanging("IntegratedSecurity")
            Me._IntegratedSecurity = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("IntegratedSecurity")
        End Set
    End Property
    Private _IntegratedSecurity As Boolean
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property DBServer As String
        Get
            Return Me._DBServer
        End Get
        Set
            Me.ReportPropertyChanging("DBServer")
            Me._DBServer = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("DBServer")
        End Set
    End Property
    Private _DBServer As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property DBName As String
        Get
            Return Me._DBName
        End Get
        Set
            Me.ReportPropertyChanging("DBName")
            Me._DBName = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("DBName")
        End Set
    End Property
    Private _DBName As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property DBUsername As String
        Get
            Return Me._DBUsername
        End Get
        Set
            Me.ReportPropertyChanging("DBUsername")
            Me._DBUsername = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("DBUsername")
        End Set
    End Property
    Private _DBUsername As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property DBPassword As String
        Get
            Return Me._DBPassword
        End Get
        Set
            Me.ReportPropertyChanging("DBPassword")
            Me._DBPassword = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("DBPassword")
        End Set
    End Property
    Private _DBPassword As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property DBIntegratedSecurity As Boolean
        Get
            Return Me._DBIntegratedSecurity
        End Get
        Set
            Me.ReportPropertyChanging("DBIntegratedSecurity")
            Me._DBIntegratedSecurity = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("DBIntegratedSecurity")
        End Set
    End Property
    Private _DBIntegratedSecurity As Boolean
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property [Default] As Boolean
        Get
            Return Me._Default
        End Get
        Set
            Me.ReportPropertyChanging("Default")
            Me._Default = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Default")
        End Set
    End Property
    Private _Default As Boolean
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Updated As Date
        Get
            Return Me._Updated
        End Get
        Set
            Me.ReportPropertyChanging("Updated")
            Me._Updated = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Updated")
        End Set
    End Property
    Private _Updated As Date
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property ProviderVersion As String
        Get
            Return Me._ProviderVersion
        End Get
        Set
            Me.ReportPropertyChanging("ProviderVersion")
            Me._ProviderVersion = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("ProviderVersion")
        End Set
    End Property
    Private _ProviderVersion As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property ApplicationCollectionID As String
        Get
            Return Me._ApplicationCollectionID
        End Get
        Set
            Me.ReportPropertyChanging("ApplicationCollectionID")
            Me._ApplicationCollectionID = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("ApplicationCollectionID")
        End Set
    End Property
    Private _ApplicationCollectionID As String

    #End Region
    
End Class

<EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="Settings_Administrator"),  _
 Serializable(),  _
 DataContractAttribute(IsReference:=true)>  _
Public Class Settings_Administrator
    Inherits EntityObject
    
    #Region "Factory Method"
    
    '''<summary>
    '''Create a new Settings_Administrator object.
    '''</summary>
    '''<param name="type">Initial value of Type.</param>
    '''<param name="id">Initial value of ID.</param>
    '''<param name="sequence">Initial value of Sequence.</param>
    Public Shared Function CreateSettings_Administrator(type As String, id As Integer, sequence As Integer) As Settings_Administrator
        Dim newAdministrator As Settings_Administrator = New Settings_Administrator()
        newAdministrator.Type = type
        newAdministrator.ID = id
        newAdministrator.Sequence = sequence
        Return newAdministrator
    End Function

    #End Region
    
    #Region "Primitive Properties"
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Type As String
        Get
            Return Me._Type
        End Get
        Set
            If (Me._Type <> value) Then
                Me.ReportPropertyChanging("Type")
                Me._Type = StructuralObject.SetValidValue(value, false)
                Me.ReportPropertyChanged("Type")
            End If
        End Set
    End Property
    Private _Type As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ID As Integer
        Get
            Return Me._ID
        End Get
        Set
            If (Me._ID <> value) Then
                Me.ReportPropertyChanging("ID")
                Me._ID = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("ID")
            End If
        End Set
    End Property
    Private _ID As Integer
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Sequence As Integer
        Get
            Return Me._Sequence
        End Get
        Set
            If (Me._Sequence <> value) Then
                Me.ReportPropertyChanging("Sequence")
                Me._Sequence = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("Sequence")
            End If
        End Set
    End Property
    Private _Sequence As Integer
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Administrators As String
        Get
            Return Me._Administrators
        End Get
        Set
            Me.ReportPropertyChanging("Administrators")
            Me._Administrators = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Administrators")
        End Set
    End Property
    Private _Administrators As String

    #End Region
    
End Class

<EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="Settings_Application"),  _
 Serializable(),  _
 DataContractAttribute(IsReference:=true)>  _
Public Class Settings_Application
    Inherits EntityObject
    
    #Region "Factory Method"
    
    '''<summary>
    '''Create a new Settings_Application object.
    '''</summary>
    '''<param name="type">Initial value of Type.</param>
    '''<param name="id">Initial value of ID.</param>
    '''<param name="sequence">Initial value of Sequence.</param>
    Public Shared Function CreateSettings_Application(type As String, id As Integer, sequence As Integer) As Settings_Application
        Dim newApplication As Settings_Application = New Settings_Application()
        newApplication.Type = type
        newApplication.ID = id
        newApplication.Sequence = sequence
        Return newApplication
    End Function

    #End Region
    
    #Region "Primitive Properties"
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Type As String
        Get
            Return Me._Type
        End Get
        Set
            If (Me._Type <> value) Then
                Me.ReportPropertyChanging("Type")
                Me._Type = StructuralObject.SetValidValue(value, false)
                Me.ReportPropertyChanged("Type")
            End If
        End Set
    End Property
    Private _Type As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ID As Integer
        Get
            Return Me._ID
        End Get
        Set
            If (Me._ID <> value) Then
                Me.ReportPropertyChanging("ID")
                Me._ID = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("ID")
            End If
        End Set
    End Property
    Private _ID As Integer
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Sequence As Integer
        Get
            Return Me._Sequence
        End Get
        Set
            If (Me._Sequence <> value) Then
                Me.ReportPropertyChanging("Sequence")
                Me._Sequence = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("Sequence")
            End If
        End Set
    End Property
    Private _Sequence As Integer
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Applications As String
        Get
            Return Me._Applications
        End Get
        Set
            Me.ReportPropertyChanging("Applications")
            Me._Applications = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Applications")
        End Set
    End Property
    Private _Applications As String

    #End Region
    
End Class

<EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="Settings_Category"),  _
 Serializable(),  _
 DataContractAttribute(IsReference:=true)>  _
Public Class Settings_Category
    Inherits EntityObject
    
    #Region "Factory Method"
    
    '''<summary>
    '''Create a new Settings_Category object.
    '''</summary>
    '''<param name="categoryID">Initial value of CategoryID.</param>
    '''<param name="column_Name">Initial value of Column_Name.</param>
    Public Shared Function CreateSettings_Category(categoryID As Integer, column_Name As String) As Settings_Category
        Dim newSettingsCategory As Settings_Category = New Settings_Category()
        newSettingsCategory.CategoryID = categoryID
        newSettingsCategory.Column_Name = column_Name
        Return newSettingsCategory
    End Function

    #End Region
    
    #Region "Primitive Properties"
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property CategoryID As Integer
        Get
            Return Me._CategoryID
        End Get
        Set
            If (Me._CategoryID <> value) Then
                Me.ReportPropertyChanging("CategoryID")
                Me._CategoryID = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("CategoryID")
            End If
        End Set
    End Property
    Private _CategoryID As Integer
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Column_Name As String
        Get
            Return Me._Column_Name
        End Get
        Set
            If (Me._Column_Name <> value) Then
                Me.ReportPropertyChanging("Column_Name")
                Me._Column_Name = StructuralObject.SetValidValue(value, false)
                Me.ReportPropertyChanged("Column_Name")
            End If
        End Set
    End Property
    Private _Column_Name As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Sequence As System.Nullable(Of Integer)
        Get
            Return Me._Sequence
        End Get
        Set
            Me.ReportPropertyChanging("Sequence")
            Me._Sequence = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Sequence")
        End Set
    End Property
    Private _Sequence As System.Nullable(Of Integer)
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Name As String
        Get
            Return Me._Name
        End Get
        Set
            Me.ReportPropertyChanging("Name")
            Me._Name = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Name")
        End Set
    End Property
    Private _Name As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Description As String
        Get
            Return Me._Description
        End Get
        Set
            Me.ReportPropertyChanging("Description")
            Me._Description = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Description")
        End Set
    End Property
    Private _Description As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property [ReadOnly] As System.Nullable(Of Boolean)
        Get
            Return Me._ReadOnly
        End Get
        Set
            Me.ReportPropertyChanging("ReadOnly")
            Me._ReadOnly = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ReadOnly")
        End Set
    End Property
    Private _ReadOnly As System.Nullable(Of Boolean)
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Type As String
        Get
            Return Me._Type
        End Get
        Set
            Me.ReportPropertyChanging("Type")
            Me._Type = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Type")
        End Set
    End Property
    Private _Type As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property ListID As System.Nullable(Of Integer)
        Get
            Return Me._ListID
        End Get
        Set
            Me.ReportPropertyChanging("ListID")
            Me._ListID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ListID")
        End Set
    End Property
    Private _ListID As System.Nullable(Of Integer)

    #End Region
    
    #Region "Navigation Properties"
    
    <DataMemberAttribute(),  _
     EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_Settings_Categories_Categories", "Categories"),  _
     XmlIgnoreAttribute(),  _
     SoapIgnoreAttribute()>  _
    Public Property Category As Category
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Category)("MDT2008TestModel.FK_Settings_Categories_Categories", "Categories").Value
        End Get
        Set
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Category)("MDT2008TestModel.FK_Settings_Categories_Categories", "Categories").Value = value
        End Set
    End Property
    
    <BrowsableAttribute(false),  _
     DataMemberAttribute()>  _
    Public Property CategoryReference As EntityReference(Of Category)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Category)("MDT2008TestModel.FK_Settings_Categories_Categories", "Categories")
        End Get
        Set
            If (Not (value) Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Category)("MDT2008TestModel.FK_Settings_Categories_Categories", "Categories", value)
            End If
        End Set
    End Property
    
    <DataMemberAttribute(),  _
     EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_Settings_Categories_Lists", "Lists"),  _
     SoapIgnoreAttribute(),  _
     XmlIgnoreAttribute()>  _
    Public Property List As List
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of List)("MDT2008TestModel.FK_Settings_Categories_Lists", "Lists").Value
        End Get
        Set
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of List)("MDT2008TestModel.FK_Settings_Categories_Lists", "Lists").Value = value
        End Set
    End Property
    
    <BrowsableAttribute(false),  _
     DataMemberAttribute()>  _
    Public Property ListReference As EntityReference(Of List)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of List)("MDT2008TestModel.FK_Settings_Categories_Lists", "Lists")
        End Get
        Set
            If (Not (value) Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of List)("MDT2008TestModel.FK_Settings_Categories_Lists", "Lists", value)
            End If
        End Set
    End Property

    #End Region
    
End Class

<EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="Settings_Package"),  _
 Serializable(),  _
 DataContractAttribute(IsReference:=true)>  _
Public Class Settings_Package
    Inherits EntityObject
    
    #Region "Factory Method"
    
    '''<summary>
    '''Create a new Settings_Package object.
    '''</summary>
    '''<param name="type">Initial value of Type.</param>
    '''<param name="id">Initial value of ID.</param>
    '''<param name="sequence">Initial value of Sequence.</param>
    Public Shared Function CreateSettings_Package(type As String, id As Integer, sequence As Integer) As Settings_Package
        Dim newPackage As Settings_Package = New Settings_Package()
        newPackage.Type = type
        newPackage.ID = id
        newPackage.Sequence = sequence
        Return newPackage
    End Function

    #End Region
    
    #Region "Primitive Properties"
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Type As String
        Get
            Return Me._Type
        End Get
        Set
            If (Me._Type <> value) Then
                Me.ReportPropertyChanging("Type")
                Me._Type = StructuralObject.SetValidValue(value, false)
                Me.ReportPropertyChanged("Type")
            End If
        End Set
    End Property
    Private _Type As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ID As Integer
        Get
            Return Me._ID
        End Get
        Set
            If (Me._ID <> value) Then
                Me.ReportPropertyChanging("ID")
                Me._ID = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("ID")
            End If
        End Set
    End Property
    Private _ID As Integer
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Sequence As Integer
        Get
            Return Me._Sequence
        End Get
        Set
            If (Me._Sequence <> value) Then
                Me.ReportPropertyChanging("Sequence")
                Me._Sequence = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("Sequence")
            End If
        End Set
    End Property
    Private _Sequence As Integer
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Packages As String
        Get
            Return Me._Packages
        End Get
        Set
            Me.ReportPropertyChanging("Packages")
            Me._Packages = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Packages")
        End Set
    End Property
    Private _Packages As String

    #End Region
    
End Class

<EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="Settings_Role"),  _
 Serializable(),  _
 DataContractAttribute(IsReference:=true)>  _
Public Class Settings_Role
    Inherits EntityObject
    
    #Region "Factory Method"
    
    '''<summary>
    '''Create a new Settings_Role object.
    '''</summary>
    '''<param name="type">Initial value of Type.</param>
    '''<param name="id">Initial value of ID.</param>
    '''<param name="sequence">Initial value of Sequence.</param>
    Public Shared Function CreateSettings_Role(type As String, id As Integer, sequence As Integer) As Settings_Role
        Dim newRole As Settings_Role = New Settings_Role()
        newRole.Type = type
        newRole.ID = id
        newRole.Sequence = sequence
        Return newRole
    End Function

    #End Region
    
    #Region "Primitive Properties"
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Type As String
        Get
            Return Me._Type
        End Get
        Set
            If (Me._Type <> value) Then
                Me.ReportPropertyChanging("Type")
                Me._Type = StructuralObject.SetValidValue(value, false)
                Me.ReportPropertyChanged("Type")
            End If
        End Set
    End Property
    Private _Type As String
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ID As Integer
        Get
            Return Me._ID
        End Get
        Set
            If (Me._ID <> value) Then
                Me.ReportPropertyChanging("ID")
                Me._ID = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("ID")
            End If
        End Set
    End Property
    Private _ID As Integer
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Sequence As Integer
        Get
            Return Me._Sequence
        End Get
        Set
            If (Me._Sequence <> value) Then
                Me.ReportPropertyChanging("Sequence")
                Me._Sequence = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("Sequence")
            End If
        End Set
    End Property
    Private _Sequence As Integer
    
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Role As String
        Get
            Return Me._Role
        End Get
        Set
            Me.ReportPropertyChanging("Role")
            Me._Role = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Role")
        End Set
    End Property
    Private _Role As String

    #End Region
    
End Class
