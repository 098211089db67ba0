' Maps the Category entity of MDT2008TestModel, which has an integer ID key, optional Name and
' Description strings and two collection-valued links. Categories_Groups gives the link rows that
' join this category to groups. Settings_Categories gives the Settings_Category rows tied to it.
' Both collections come from the RelationshipManager by association and role name rather than from
' fields, and CreateCategory sets only the key.
Imports System.Runtime.Serialization
Imports System.Data.Objects.DataClasses
Imports System.Xml.Serialization

<Serializable(), _
 DataContractAttribute(IsReference:=True), _
 EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="Category")> _
Public Class Category
    Inherits EntityObject

    #Region "Factory Method"
    ''' <summary>
    ''' Create a new Category object.
    ''' </summary>
    ''' <param name="id">Initial value of the ID property.</param>
    Public Shared Function CreateCategory(id As Integer) As Category
        ' Name and Description stay Nothing. Both collections are produced on demand by the
        ' RelationshipManager and start empty for a new object.
        Dim newCategory As New Category()
        newCategory.ID = id
        Return newCategory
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
            ' Equal IDs skip notification, so setting the current key again on an attached
            ' Category causes no key change.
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
            ' True lets Name be cleared to Nothing, and the change is reported on every
            ' assignment.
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
     EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_Categories_Groups_Categories", "Categories_Groups")> _
    Public Property Categories_Groups As EntityCollection(Of Categories_Groups)
        Get
            ' The returned collection is live: adding or removing items changes the
            ' FK_Categories_Groups_Categories association, and each added item's Category then
            ' points back to this entity.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Categories_Groups)("MDT2008TestModel.FK_Categories_Groups_Categories", "Categories_Groups")
        End Get
        Set(value As EntityCollection(Of Categories_Groups))
            ' A Nothing value is ignored. Otherwise InitializeRelatedCollection attaches the given
            ' collection, such as one the data contract serializer rebuilds, as this entity's end
            ' of the association.
            If (Not value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Categories_Groups)("MDT2008TestModel.FK_Categories_Groups_Categories", "Categories_Groups", value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnoreAttribute(), _
     SoapIgnoreAttribute(), _
     DataMemberAttribute(), _
     EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_Settings_Categories_Categories", "Settings_Categories")> _
    Public Property Settings_Categories As EntityCollection(Of Settings_Category)
        Get
            ' Follows the same pattern for Settings_Category rows over
            ' FK_Settings_Categories_Categories. The property name is plural, while the element
            ' type is singular.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Settings_Category)("MDT2008TestModel.FK_Settings_Categories_Categories", "Settings_Categories")
        End Get
        Set(value As EntityCollection(Of Settings_Category))
            If (Not value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Settings_Category)("MDT2008TestModel.FK_Settings_Categories_Categories", "Settings_Categories", value)
            End If
        End Set
    End Property
    #End Region
End Class
