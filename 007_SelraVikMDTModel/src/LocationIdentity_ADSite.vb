' Maps the LocationIdentity_ADSite entity, whose composite key is the pair ID and ADSite. Both key
' setters compare before notifying, so an unchanged value raises nothing. The ADSite key string
' refuses Nothing. The link to the owning LocationIdentity is exposed as an object and as its
' EntityReference over LocationIdentityLocationIdentity_ADSite, the other end of
' LocationIdentity.LocationIdentity_ADSites.
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<Serializable()>
<EdmEntityType(NamespaceName:="MDT2008TestModel", Name:="LocationIdentity_ADSite")>
<DataContract(IsReference:=True)>
Partial Public Class LocationIdentity_ADSite
    Inherits EntityObject

    Private _ID As Integer
    Private _ADSite As String

    #Region "Factory Method"

    ''' <summary>
    ''' Both parts of the composite key are arguments because neither may be Nothing; the
    ''' LocationIdentity link is left unset.
    ''' </summary>
    Public Shared Function CreateLocationIdentity_ADSite(ByVal id As Integer, ByVal aDSite As String) As LocationIdentity_ADSite
        Dim site As LocationIdentity_ADSite = New LocationIdentity_ADSite()
        site.ID = id
        site.ADSite = aDSite
        Return site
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

    <EdmScalarProperty(EntityKeyProperty:=True, IsNullable:=False)>
    <DataMember()>
    Public Property ADSite() As String
        Get
            Return _ADSite
        End Get
        Set(ByVal value As String)
            ' Only a changed value goes on, which keeps an unchanged site name from raising the
            ' notifications that key handling reacts to.
            If (_ADSite <> value) Then
                ReportPropertyChanging("ADSite")
                ' False makes SetValidValue reject Nothing, matching IsNullable:=False on this key
                ' column.
                _ADSite = StructuralObject.SetValidValue(value, False)
                ReportPropertyChanged("ADSite")
            End If
        End Set
    End Property

    #End Region
    #Region "Navigation Properties"

    <XmlIgnore()>
    <EdmRelationshipNavigationProperty("MDT2008TestModel", "LocationIdentityLocationIdentity_ADSite", "LocationIdentity")>
    <DataMember()>
    <SoapIgnore()>
    Public Property LocationIdentity() As LocationIdentity
        Get
            ' Returns Nothing when the owning LocationIdentity is neither loaded nor attached.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of LocationIdentity)("MDT2008TestModel.LocationIdentityLocationIdentity_ADSite", "LocationIdentity").Value
        End Get
        Set(ByVal value As LocationIdentity)
            ' Assigning Nothing removes the link to the owning LocationIdentity.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of LocationIdentity)("MDT2008TestModel.LocationIdentityLocationIdentity_ADSite", "LocationIdentity").Value = value
        End Set
    End Property

    <Browsable(False)>
    <DataMember()>
    Public Property LocationIdentityReference() As EntityReference(Of LocationIdentity)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of LocationIdentity)("MDT2008TestModel.LocationIdentityLocationIdentity_ADSite", "LocationIdentity")
        End Get
        Set(ByVal value As EntityReference(Of LocationIdentity))
            ' Null is ignored, so this setter cannot clear the link; the LocationIdentity property
            ' above can.
            If (value IsNot Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of LocationIdentity)("MDT2008TestModel.LocationIdentityLocationIdentity_ADSite", "LocationIdentity", value)
            End If
        End Set
    End Property

    #End Region
End Class
