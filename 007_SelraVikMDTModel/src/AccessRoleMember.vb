' Maps the integer-keyed AccessRoleMember entity of MDT2008TestModel, which holds optional UserID,
' AccessRoleID and Instance numbers and links to one User and one AccessRole. Scalar setters
' report around each write so the context's change tracker records it. The navigation properties
' keep no fields of their own; they ask the RelationshipManager for the EntityReference of an
' association, named by association and target role. Each plain navigation property reads or
' writes the related entity itself, while the matching Reference property exposes the reference
' object for loading and for data contract serialization.
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

''' <summary>
''' IsReference:=True makes the data contract serializer write object references, so a graph that
''' reaches the same entity twice, or loops back through its relationships, serializes without
''' duplicating it.
''' </summary>
<Serializable(), _
 EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="AccessRoleMember"), _
 DataContractAttribute(IsReference:=True)> _
Public Class AccessRoleMember
    Inherits EntityObject

    #Region "Factory Method"
    ''' <summary>
    ''' Create a new AccessRoleMember object.
    ''' </summary>
    ''' <param name="id">Initial value of the ID property.</param>
    Public Shared Function CreateAccessRoleMember(id As Integer) As AccessRoleMember
        ' ID is the only value the model requires. The three nullable integers start as Nothing,
        ' and neither related entity is set.
        Dim newAccessRoleMember As New AccessRoleMember()
        newAccessRoleMember.ID = id
        Return newAccessRoleMember
    End Function
    #End Region
    #Region "Primitive Properties"
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), _
     DataMemberAttribute()> _
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            ' An equal value skips the reports, so assigning the key the entity already has is not
            ' counted as a key change.
            If (_ID <> value) Then
                ReportPropertyChanging("ID")
                _ID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("ID")
            End If
        End Set
    End Property
    Private _ID As Integer
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     DataMemberAttribute()> _
    Public Property UserID As System.Nullable(Of Integer)
        Get
            Return _UserID
        End Get
        Set(value As System.Nullable(Of Integer))
            ' Nullable setters report on every assignment, and SetValidValue passes Nothing
            ' through, so clearing UserID to Nothing is allowed.
            ReportPropertyChanging("UserID")
            _UserID = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("UserID")
        End Set
    End Property
    Private _UserID As System.Nullable(Of Integer)
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     DataMemberAttribute()> _
    Public Property AccessRoleID As System.Nullable(Of Integer)
        Get
            Return _AccessRoleID
        End Get
        Set(value As System.Nullable(Of Integer))
            ReportPropertyChanging("AccessRoleID")
            _AccessRoleID = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("AccessRoleID")
        End Set
    End Property
    Private _AccessRoleID As System.Nullable(Of Integer)
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     DataMemberAttribute()> _
    Public Property Instance As System.Nullable(Of Integer)
        Get
            Return _Instance
        End Get
        Set(value As System.Nullable(Of Integer))
            ReportPropertyChanging("Instance")
            _Instance = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("Instance")
        End Set
    End Property
    Private _Instance As System.Nullable(Of Integer)
    #End Region
    #Region "Navigation Properties"
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnoreAttribute(), _
     SoapIgnoreAttribute(), _
     DataMemberAttribute(), _
     EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_Users_AccessRoles_AccessRoles", "AccessRoles")> _
    Public Property AccessRole As AccessRole
        Get
            ' Value is the related AccessRole, or Nothing when none is assigned or loaded. The
            ' association name here must match the one in the
            ' EdmRelationshipNavigationPropertyAttribute, qualified with the model namespace.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of AccessRole)("MDT2008TestModel.FK_Users_AccessRoles_AccessRoles", "AccessRoles").Value
        End Get
        Set(value As AccessRole)
            ' Assigning an entity replaces the relationship in the context, and assigning Nothing
            ' removes it.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of AccessRole)("MDT2008TestModel.FK_Users_AccessRoles_AccessRoles", "AccessRoles").Value = value
        End Set
    End Property
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <BrowsableAttribute(False), _
     DataMemberAttribute()> _
    Public Property AccessRoleReference As EntityReference(Of AccessRole)
        Get
            ' Returns the EntityReference itself, through which callers can Load the AccessRole or
            ' read its EntityKey without loading the entity.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of AccessRole)("MDT2008TestModel.FK_Users_AccessRoles_AccessRoles", "AccessRoles")
        End Get
        Set(value As EntityReference(Of AccessRole))
            ' A Nothing value is ignored rather than clearing the link. A real reference, such as
            ' one the data contract serializer builds from the DataMember, is passed to
            ' InitializeRelatedReference and wired into this entity's relationships.
            If (Not value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of AccessRole)("MDT2008TestModel.FK_Users_AccessRoles_AccessRoles", "AccessRoles", value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnoreAttribute(), _
     SoapIgnoreAttribute(), _
     DataMemberAttribute(), _
     EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_Users_AccessRoles_Users", "Users")> _
    Public Property User As User
        Get
            ' Follows the same pattern as AccessRole, over the FK_Users_AccessRoles_Users
            ' association with target role Users.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of User)("MDT2008TestModel.FK_Users_AccessRoles_Users", "Users").Value
        End Get
        Set(value As User)
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of User)("MDT2008TestModel.FK_Users_AccessRoles_Users", "Users").Value = value
        End Set
    End Property
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <BrowsableAttribute(False), _
     DataMemberAttribute()> _
    Public Property UserReference As EntityReference(Of User)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of User)("MDT2008TestModel.FK_Users_AccessRoles_Users", "Users")
        End Get
        Set(value As EntityReference(Of User))
            ' As with AccessRoleReference, a Nothing value leaves the existing reference
            ' untouched.
            If (Not value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of User)("MDT2008TestModel.FK_Users_AccessRoles_Users", "Users", value)
            End If
        End Set
    End Property
    #End Region
End Class
