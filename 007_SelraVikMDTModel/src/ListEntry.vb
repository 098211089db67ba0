' Maps the ListEntry entity as an EntityObject with key ID, nullable ListID and Sequence, and
' optional Text and Value strings. Scalar setters wrap each write in ReportPropertyChanging and
' ReportPropertyChanged for the change tracker. The owning List is exposed twice: as an object
' through List and as its EntityReference through ListReference. Both resolve the Lists end of
' FK_ListEntries_Lists, which is the opposite end from List.ListEntries.
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<Serializable()>
<DataContract(IsReference:=True)>
<EdmEntityType(NamespaceName:="MDT2008TestModel", Name:="ListEntry")>
Partial Public Class ListEntry
    Inherits EntityObject

    Private _ID As Integer
    Private _ListID As Nullable(Of Integer)
    Private _Text As String
    Private _Value As String
    Private _Sequence As Nullable(Of Integer)

    #Region "Factory Method"

    ''' <summary>
    ''' Only the key is required; ListID, Text, Value and Sequence stay Nothing, and the List
    ''' reference starts empty.
    ''' </summary>
    Public Shared Function CreateListEntry(ByVal id As Integer) As ListEntry
        Dim entry As ListEntry = New ListEntry()
        entry.ID = id
        Return entry
    End Function

    #End Region
    #Region "Primitive Properties"

    <EdmScalarProperty(EntityKeyProperty:=True, IsNullable:=False)>
    <DataMember()>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            If (_ID <> value) Then
                ReportPropertyChanging("ID")
                _ID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("ID")
            End If
        End Set
    End Property

    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property ListID() As Nullable(Of Integer)
        Get
            Return _ListID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            ' Only stores the number and reports the change; it does not load or alter the List
            ' reference below, so ListID and List are set independently here.
            ReportPropertyChanging("ListID")
            _ListID = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("ListID")
        End Set
    End Property

    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            ReportPropertyChanging("Text")
            _Text = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Text")
        End Set
    End Property

    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            ReportPropertyChanging("Value")
            _Value = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Value")
        End Set
    End Property

    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property Sequence() As Nullable(Of Integer)
        Get
            Return _Sequence
        End Get
        Set(ByVal value As Nullable(Of Integer))
            ' Nullable(Of Integer) lets an entry have no Sequence; SetValidValue passes Nothing
            ' through for a nullable value type.
            ReportPropertyChanging("Sequence")
            _Sequence = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("Sequence")
        End Set
    End Property

    #End Region
    #Region "Navigation Properties"

    <DataMember()>
    <SoapIgnore()>
    <EdmRelationshipNavigationProperty("MDT2008TestModel", "FK_ListEntries_Lists", "Lists")>
    <XmlIgnore()>
    Public Property List() As List
        Get
            ' Unwraps the reference's Value, which is Nothing when the related List is neither
            ' loaded nor attached; reading it does not load it.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of List)("MDT2008TestModel.FK_ListEntries_Lists", "Lists").Value
        End Get
        Set(ByVal value As List)
            ' Assigning Nothing here removes the relationship, unlike ListReference, whose setter
            ' ignores Nothing.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of List)("MDT2008TestModel.FK_ListEntries_Lists", "Lists").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Browsable(False) hides the raw EntityReference from designer property grids; it is the same
    ''' reference the List property unwraps.
    ''' </summary>
    <Browsable(False)>
    <DataMember()>
    Public Property ListReference() As EntityReference(Of List)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of List)("MDT2008TestModel.FK_ListEntries_Lists", "Lists")
        End Get
        Set(ByVal value As EntityReference(Of List))
            ' A null reference is skipped; otherwise InitializeRelatedReference attaches the
            ' supplied reference, as when a deserialized entry restores its link.
            If (value IsNot Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of List)("MDT2008TestModel.FK_ListEntries_Lists", "Lists", value)
            End If
        End Set
    End Property

    #End Region
End Class
