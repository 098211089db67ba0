' Maps the Categories_Groups entity, a row that links one Category to one Group, with a composite
' key of GroupID and CategoryID and an optional Sequence number. The factory sets both key parts.
' The Category and Group navigation properties resolve the two ends through the
' RelationshipManager, using the FK_Categories_Groups_Categories and FK_Categories_Groups_Groups
' associations. The other ends of those associations are the Categories_Groups collections on
' Category and Group. Setting Category here and adding this row to Category.Categories_Groups act
' on the same association, so the context keeps both sides in step.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses

''' <summary>
''' The pair (GroupID, CategoryID) is the entity key, so a given Category can be linked to a given
''' Group by at most one row.
''' </summary>
<Serializable(), _
 EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="Categories_Groups"), _
 DataContractAttribute(IsReference:=True)> _
Public Class Categories_Groups
    Inherits EntityObject

    #Region "Factory Method"
    ''' <summary>
    ''' Create a new Categories_Groups object.
    ''' </summary>
    ''' <param name="groupID">Initial value of the GroupID property.</param>
    ''' <param name="categoryID">Initial value of the CategoryID property.</param>
    Public Shared Function CreateCategories_Groups(groupID As Integer, categoryID As Integer) As Categories_Groups
        ' Both key parts are required, and Sequence is left Nothing. Integer fields start at 0, so
        ' CreateCategories_Groups(0, 0) enters neither setter's body and reports no change.
        Dim newCategories_Groups As New Categories_Groups()
        newCategories_Groups.GroupID = groupID
        newCategories_Groups.CategoryID = categoryID
        Return newCategories_Groups
    End Function
    #End Region
    #Region "Primitive Properties"
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), _
     DataMemberAttribute()> _
    Public Property GroupID As Integer
        Get
            Return _GroupID
        End Get
        Set(value As Integer)
            ' A key part that is not changing reports nothing, so assigning the same value does
            ' not register as a key edit.
            If (_GroupID <> value) Then
                ReportPropertyChanging("GroupID")
                _GroupID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("GroupID")
            End If
        End Set
    End Property
    Private _GroupID As Integer
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), _
     DataMemberAttribute()> _
    Public Property CategoryID As Integer
        Get
            Return _CategoryID
        End Get
        Set(value As Integer)
            ' This guard works the same way as the GroupID guard. Each key part is checked on its
            ' own, so changing only CategoryID reports only CategoryID.
            If (_CategoryID <> value) Then
                ReportPropertyChanging("CategoryID")
                _CategoryID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("CategoryID")
            End If
        End Set
    End Property
    Private _CategoryID As Integer
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     DataMemberAttribute()> _
    Public Property Sequence As System.Nullable(Of Integer)
        Get
            Return _Sequence
        End Get
        Set(value As System.Nullable(Of Integer))
            ' Sequence is nullable and not part of the key, so it is reported on every assignment,
            ' including Nothing.
            ReportPropertyChanging("Sequence")
            _Sequence = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("Sequence")
        End Set
    End Property
    Private _Sequence As System.Nullable(Of Integer)
    #End Region
    #Region "Navigation Properties"
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnoreAttribute(), _
     SoapIgnoreAttribute(), _
     DataMemberAttribute(), _
     EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_Categories_Groups_Categories", "Categories")> _
    Public Property Category As Category
        Get
            ' Reads the Category at the Categories end of the association. The result is Nothing
            ' until the reference is loaded or assigned.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Category)("MDT2008TestModel.FK_Categories_Groups_Categories", "Categories").Value
        End Get
        Set(value As Category)
            ' Assigning here updates the same association that Category.Categories_Groups exposes
            ' from the other end.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Category)("MDT2008TestModel.FK_Categories_Groups_Categories", "Categories").Value = value
        End Set
    End Property
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <BrowsableAttribute(False), _
     DataMemberAttribute()> _
    Public Property CategoryReference As EntityReference(Of Category)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Category)("MDT2008TestModel.FK_Categories_Groups_Categories", "Categories")
        End Get
        Set(value As EntityReference(Of Category))
            ' A Nothing reference is ignored. InitializeRelatedReference is reached only with an
            ' actual EntityReference, such as one the data contract serializer restores through
            ' the DataMember attribute.
            If (Not value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Category)("MDT2008TestModel.FK_Categories_Groups_Categories", "Categories", value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnoreAttribute(), _
     SoapIgnoreAttribute(), _
     DataMemberAttribute(), _
     EdmRelationshipNavigationPropertyAttribute("MDT2008TestModel", "FK_Categories_Groups_Groups", "Groups")> _
    Public Property Group As Group
        Get
            ' The Group end works the same way, through FK_Categories_Groups_Groups, whose other
            ' end is Group.Categories_Groups.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Group)("MDT2008TestModel.FK_Categories_Groups_Groups", "Groups").Value
        End Get
        Set(value As Group)
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Group)("MDT2008TestModel.FK_Categories_Groups_Groups", "Groups").Value = value
        End Set
    End Property
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <BrowsableAttribute(False), _
     DataMemberAttribute()> _
    Public Property GroupReference As EntityReference(Of Group)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Group)("MDT2008TestModel.FK_Categories_Groups_Groups", "Groups")
        End Get
        Set(value As EntityReference(Of Group))
            If (Not value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Group)("MDT2008TestModel.FK_Categories_Groups_Groups", "Groups", value)
            End If
        End Set
    End Property
    #End Region
End Class
