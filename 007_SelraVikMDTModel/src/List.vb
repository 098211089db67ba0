' Maps the List entity of the MDT2008TestModel conceptual model onto an Entity Framework
' EntityObject. It has a key ID, optional Name and Description, and a required Multiple flag. Each
' scalar setter wraps the field write in ReportPropertyChanging and ReportPropertyChanged, so the
' change tracker sees the old and new values. The two collection properties reach entries and
' Settings_Category rows through the relationship manager. They pair with the List reference on
' ListEntry across FK_ListEntries_Lists.
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<Serializable()>
<EdmEntityType(NamespaceName:="MDT2008TestModel", Name:="List")>
<DataContract(IsReference:=True)>
Partial Public Class List
    Inherits EntityObject

    Private _ID As Integer
    Private _Name As String
    Private _Description As String
    Private _Multiple As Boolean

    #Region "Factory Method"

    ''' <summary>
    ''' Takes exactly the non-nullable members, ID and Multiple; Name and Description stay Nothing
    ''' until assigned.
    ''' </summary>
    Public Shared Function CreateList(ByVal id As Integer, ByVal multiple As Boolean) As List
        Dim newList As List = New List()
        newList.ID = id
        newList.Multiple = multiple
        Return newList
    End Function

    #End Region
    #Region "Primitive Properties"

    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=True, IsNullable:=False)>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            ' The guard skips both notifications when the key is given its current value, so
            ' rewriting an unchanged ID never triggers key-change handling.
            If (_ID <> value) Then
                ReportPropertyChanging("ID")
                _ID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("ID")
            End If
        End Set
    End Property

    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            ReportPropertyChanging("Name")
            ' Passing True lets SetValidValue accept Nothing, matching IsNullable:=True; with no
            ' equality guard, every assignment reports a change, even of the same text.
            _Name = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Name")
        End Set
    End Property

    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            ReportPropertyChanging("Description")
            _Description = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Description")
        End Set
    End Property

    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=False)>
    <DataMember()>
    Public Property Multiple() As Boolean
        Get
            Return _Multiple
        End Get
        Set(ByVal value As Boolean)
            ' Unlike ID, this setter has no equality check, so assigning the current flag still
            ' raises both notifications.
            ReportPropertyChanging("Multiple")
            _Multiple = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("Multiple")
        End Set
    End Property

    #End Region
    #Region "Navigation Properties"

    ''' <summary>
    ''' XmlIgnore and SoapIgnore keep the collection out of XML and SOAP output, while DataMember
    ''' with IsReference lets the data-contract serializer carry it without looping through each
    ''' entry's back-reference.
    ''' </summary>
    <XmlIgnore()>
    <DataMember()>
    <SoapIgnore()>
    <EdmRelationshipNavigationProperty("MDT2008TestModel", "FK_ListEntries_Lists", "ListEntries")>
    Public Property ListEntries() As EntityCollection(Of ListEntry)
        Get
            ' The relationship name is namespace-qualified here; the role ListEntries names the
            ' entry end, while ListEntry addresses the same relationship through the role Lists.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of ListEntry)("MDT2008TestModel.FK_ListEntries_Lists", "ListEntries")
        End Get
        Set(ByVal value As EntityCollection(Of ListEntry))
            ' Nothing is ignored rather than clearing the collection; a non-null value goes to
            ' InitializeRelatedCollection, which attaches a collection built elsewhere, as during
            ' deserialization.
            If (value IsNot Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of ListEntry)("MDT2008TestModel.FK_ListEntries_Lists", "ListEntries", value)
            End If
        End Set
    End Property

    <SoapIgnore()>
    <XmlIgnore()>
    <DataMember()>
    <EdmRelationshipNavigationProperty("MDT2008TestModel", "FK_Settings_Categories_Lists", "Settings_Categories")>
    Public Property Settings_Categories() As EntityCollection(Of Settings_Category)
        Get
            ' Same pattern as ListEntries, over FK_Settings_Categories_Lists with the
            ' Settings_Categories role.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Settings_Category)("MDT2008TestModel.FK_Settings_Categories_Lists", "Settings_Categories")
        End Get
        Set(ByVal value As EntityCollection(Of Settings_Category))
            If (value IsNot Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Settings_Category)("MDT2008TestModel.FK_Settings_Categories_Lists", "Settings_Categories", value)
            End If
        End Set
    End Property

    #End Region
End Class
