' Maps the Group entity of MDT2008TestModel, which has an integer ID key, optional Name and
' Description strings and two collection links read from the RelationshipManager. AccessRoles
' yields AccessRole entities over FK_AccessRoles_Groups. Categories_Groups yields the link rows
' over FK_Categories_Groups_Groups, the association whose other end is Categories_Groups.Group.
' CreateGroup sets only the key.
Imports System.Runtime.Serialization
Imports System.Data.Objects.DataClasses
Imports System.Xml.Serialization

''' <summary>
''' IsReference:=True keeps the cycle between Group and Categories_Groups serializable, since each
''' link row also points back to its Group.
''' </summary>
<Serializable(), _
 EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="Group"), _
 DataContractAttribute(IsReference:=True)> _
Public Class Group
    Inherits EntityObject

    #Region "Factory Method"
    ''' <summary>
    ''' Create a new Group object.
    ''' </summary>
    ''' <param name="id">Initial value of the ID property.</param>
    Public Shared Function CreateGroup(id As Integer) As Group
        ' Name and Description are left Nothing. CreateGroup(0) matches the Integer field's
        ' default, so it reports no change.
        Dim newGroup As New Group()
        newGroup.ID = id
        Return newGroup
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
            ' Only a changed ID is reported, so assigning the current key again on an attached
            ' Group does not trigger the tracker's key-change check.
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
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            ReportPropertyChanging("Name")
            _Name = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Name")
        End Set
    End Property
    Private _Name As String
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     DataMemberAttribute()> _
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            ReportPropertyChanging("Description")
            _Description = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Description")
        End Set
    End Property
    Private _Description As String
    #End Region
    #Region "Navigation Properties"
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnoreAttribute(), _
     SoapIgnoreAttribute(), _
     DataMemberAttribute(), _
     EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_AccessRoles_Groups", "AccessRoles")> _
    Public Property AccessRoles As EntityCollection(Of AccessRole)
        Get
            ' Returns the live collection, so adding an AccessRole here records it in
            ' FK_AccessRoles_Groups for this Group.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of AccessRole)("MDT2008TestModel.FK_AccessRoles_Groups", "AccessRoles")
        End Get
        Set(value As EntityCollection(Of AccessRole))
            ' A Nothing collection is ignored. A non-Nothing one, for example from
            ' deserialization, becomes this Group's end of the association through
            ' InitializeRelatedCollection.
            If (Not value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of AccessRole)("MDT2008TestModel.FK_AccessRoles_Groups", "AccessRoles", value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnoreAttribute(), _
     SoapIgnoreAttribute(), _
     DataMemberAttribute(), _
     EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_Categories_Groups_Groups", "Categories_Groups")> _
    Public Property Categories_Groups As EntityCollection(Of Categories_Groups)
        Get
            ' Items added here get their Group set to this entity, which keeps both sides of
            ' FK_Categories_Groups_Groups consistent in the context.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Categories_Groups)("MDT2008TestModel.FK_Categories_Groups_Groups", "Categories_Groups")
        End Get
        Set(value As EntityCollection(Of Categories_Groups))
            If (Not value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Categories_Groups)("MDT2008TestModel.FK_Categories_Groups_Groups", "Categories_Groups", value)
            End If
        End Set
    End Property

    #End Region
End Class
