' Defines the AccessRole entity for an Entity Framework object model. It holds a key ID, three
' nullable text fields, seven nullable byte fields, a nullable Default flag and a nullable
' GroupID, plus navigations to a Group and to AccessRoleMember entries. Each scalar setter passes
' the new value through StructuralObject.SetValidValue, between ReportPropertyChanging and
' ReportPropertyChanged, so a tracking context records the change and
' PropertyChanging/PropertyChanged listeners fire. The navigation properties keep no fields of
' their own; they read and write through the entity's RelationshipManager. Instances come from
' MDTEntities.AccessRoles, or from CreateAccessRole followed by MDTEntities.AddToAccessRoles.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Runtime.Serialization

Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Xml.Serialization

''' <summary>
''' The namespace and name in EdmEntityTypeAttribute must match the conceptual model, or Entity
''' Framework cannot map this class. IsReference:=True makes data-contract serialization write an
''' object once and refer back to it when it is reached again in the same graph.
''' </summary>
<Serializable(), EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="AccessRole"), DataContractAttribute(IsReference:=True)> _
Public Class AccessRole
    Inherits EntityObject
    ''' <summary>
    ''' Sets only ID, the one property declared non-nullable, and leaves everything else Nothing.
    ''' For example, CreateAccessRole(5) gives ID 5, with Name, Default and GroupID all Nothing.
    ''' </summary>
    Public Shared Function CreateAccessRole(ByVal id As Integer) As AccessRole
        Dim accessRole As New AccessRole()
        accessRole.ID = id
        Return accessRole
    End Function
    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), DataMemberAttribute()> _
    Public Property ID() As Integer
        Get
            Return Me._ID
        End Get
        Set(ByVal value As Integer)
            ' This is the only setter with an equality guard. Assigning 5 over 5 raises no events
            ' and does not mark the property modified. For an entity already tracked in a
            ' non-Added state, Entity Framework refuses a key change inside
            ' ReportPropertyChanging.
            If Not Me._ID = value Then
                ' Changing must come before the assignment so the tracker can capture the original
                ' value, and Changed after it so listeners see the new one.
                Me.ReportPropertyChanging("ID")
                Me._ID = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("ID")
            End If
        End Set
    End Property
    Private _ID As Integer

    ''' <summary>
    ''' The True passed to SetValidValue in the setter permits Nothing, matching IsNullable:=True;
    ''' with False, SetValidValue would throw on Nothing.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            ' There is no equality guard here, so every assignment raises both events and marks
            ' Name modified, even when the same string is assigned again.
            Me.ReportPropertyChanging("Name")
            Me._Name = StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Name")
        End Set
    End Property
    Private _Name As String

    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("Description")
            Me._Description = StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Description")
        End Set
    End Property
    Private _Description As String

    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Type() As String
        Get
            Return Me._Type
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("Type")
            Me._Type = StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Type")
        End Set
    End Property
    Private _Type As String

    ''' <summary>
    ''' A Nullable(Of Byte) holds 0 to 255, or Nothing when no value is stored. SetValidValue
    ''' returns such a value unchanged. The six byte properties that follow use the same pattern.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Details() As Nullable(Of Byte)
        Get
            Return Me._Details
        End Get
        Set(ByVal value As Nullable(Of Byte))
            Me.ReportPropertyChanging("Details")
            Me._Details = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Details")
        End Set
    End Property
    Private _Details As Nullable(Of Byte)

    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Settings() As Nullable(Of Byte)
        Get
            Return Me._Settings
        End Get
        Set(ByVal value As Nullable(Of Byte))
            Me.ReportPropertyChanging("Settings")
            Me._Settings = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Settings")
        End Set
    End Property
    Private _Settings As Nullable(Of Byte)

    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Applications() As Nullable(Of Byte)
        Get
            Return Me._Applications
        End Get
        Set(ByVal value As Nullable(Of Byte))
            Me.ReportPropertyChanging("Applications")
            Me._Applications = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Applications")
        End Set
    End Property
    Private _Applications As Nullable(Of Byte)

    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Packages() As Nullable(Of Byte)
        Get
            Return Me._Packages
        End Get
        Set(ByVal value As Nullable(Of Byte))
            Me.ReportPropertyChanging("Packages")
            Me._Packages = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Packages")
        End Set
    End Property
    Private _Packages As Nullable(Of Byte)

    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Administrators() As Nullable(Of Byte)
        Get
            Return Me._Administrators
        End Get
        Set(ByVal value As Nullable(Of Byte))
            Me.ReportPropertyChanging("Administrators")
            Me._Administrators = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Administrators")
        End Set
    End Property
    Private _Administrators As Nullable(Of Byte)

    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Gateways() As Nullable(Of Byte)
        Get
            Return Me._Gateways
        End Get
        Set(ByVal value As Nullable(Of Byte))
            Me.ReportPropertyChanging("Gateways")
            Me._Gateways = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Gateways")
        End Set
    End Property
    Private _Gateways As Nullable(Of Byte)

    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Roles() As Nullable(Of Byte)
        Get
            Return Me._Roles
        End Get
        Set(ByVal value As Nullable(Of Byte))
            Me.ReportPropertyChanging("Roles")
            Me._Roles = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Roles")
        End Set
    End Property
    Private _Roles As Nullable(Of Byte)

    ''' <summary>
    ''' The brackets are required because Default is a Visual Basic keyword. The string reported to
    ''' the tracker is "Default" without brackets, the name the model uses. The value has three
    ''' states: True, False or Nothing.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property [Default]() As Nullable(Of Boolean)
        Get
            Return Me._Default
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            Me.ReportPropertyChanging("Default")
            Me._Default = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Default")
        End Set
    End Property
    Private _Default As Nullable(Of Boolean)

    ''' <summary>
    ''' Nothing, not 0, is what represents an absent group id here.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property GroupID() As Nullable(Of Integer)
        Get
            Return Me._GroupID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me.ReportPropertyChanging("GroupID")
            Me._GroupID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("GroupID")
        End Set
    End Property
    Private _GroupID As Nullable(Of Integer)

    ''' <summary>
    ''' Reads and writes go through GroupReference.Value. Reading on an attached entity, with
    ''' MDTEntities lazy loading on, loads the related Group on first access. Assigning Nothing
    ''' removes the relationship. XmlIgnore and SoapIgnore stop the XML and SOAP serializers from
    ''' following this link, while DataMember keeps it for data-contract serialization.
    ''' </summary>
    <EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_AccessRoles_Groups", "Groups"), XmlIgnore(), SoapIgnore(), DataMemberAttribute()> _
    Public Property Group() As Group
        Get
            Return Me.GroupReference.Value
        End Get
        Set(ByVal value As Group)
            Me.GroupReference.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Browsable False hides this property from designers and property grids. The relationship name
    ''' and role passed to GetRelatedReference must match those in Group's
    ''' EdmRelationshipNavigationPropertyAttribute.
    ''' </summary>
    <BrowsableAttribute(False), DataMemberAttribute()> _
    Public Property GroupReference() As EntityReference(Of Group)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Group)("MDT2008TestModel.FK_AccessRoles_Groups", "Groups")
        End Get
        Set(ByVal value As EntityReference(Of Group))
            ' Assigning Nothing is ignored and leaves the current reference in place. A non-null
            ' EntityReference is handed to InitializeRelatedReference, which is how a deserialized
            ' reference gets connected to this entity.
            If Not (value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Group)("MDT2008TestModel.FK_AccessRoles_Groups", "Groups", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the many side of the relationship: the getter returns the live EntityCollection, so
    ''' adding an AccessRoleMember to it links that member to this role.
    ''' </summary>
    <EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_Users_AccessRoles_AccessRoles", "Users_AccessRoles"), XmlIgnore(), SoapIgnore(), DataMemberAttribute()> _
    Public Property Users_AccessRoles() As EntityCollection(Of AccessRoleMember)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of AccessRoleMember)("MDT2008TestModel.FK_Users_AccessRoles_AccessRoles", "Users_AccessRoles")
        End Get
        Set(ByVal value As EntityCollection(Of AccessRoleMember))
            ' As with GroupReference, assigning Nothing does nothing, and a non-null collection is
            ' attached through InitializeRelatedCollection.
            If Not (value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of AccessRoleMember)("MDT2008TestModel.FK_Users_AccessRoles_AccessRoles", "Users_AccessRoles", value)
            End If
        End Set
    End Property

End Class
