' Maps the LocationIdentity entity, with integer key ID and an optional Location string. Two
' collections hang off it through the relationship manager. Default-gateway rows go over
' FK_LocationIdentity, and AD-site rows go over LocationIdentityLocationIdentity_ADSite. Each is
' matched by a LocationIdentity reference on the child class. The scalar setters report changes
' before and after the field write, and the ID setter skips both when the key is unchanged.
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<Serializable()>
<DataContract(IsReference:=True)>
<EdmEntityType(NamespaceName:="MDT2008TestModel", Name:="LocationIdentity")>
Partial Public Class LocationIdentity
    Inherits EntityObject

    Private _ID As Integer
    Private _Location As String

    #Region "Factory Method"

    Public Shared Function CreateLocationIdentity(ByVal id As Integer) As LocationIdentity
        Dim identity As LocationIdentity = New LocationIdentity()
        ' Only the key is set; Location stays Nothing and both collections are empty until loaded
        ' or filled.
        identity.ID = id
        Return identity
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
            If (_ID <> value) Then
                ReportPropertyChanging("ID")
                _ID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("ID")
            End If
        End Set
    End Property

    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property Location() As String
        Get
            Return _Location
        End Get
        Set(ByVal value As String)
            ' No equality guard, so assigning the same location still reports a change; True lets
            ' Nothing through, per IsNullable:=True.
            ReportPropertyChanging("Location")
            _Location = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Location")
        End Set
    End Property

    #End Region
    #Region "Navigation Properties"

    <SoapIgnore()>
    <XmlIgnore()>
    <EdmRelationshipNavigationProperty("MDT2008TestModel", "FK_LocationIdentity", "LocationIdentity_DefaultGateway")>
    <DataMember()>
    Public Property LocationIdentity_DefaultGateway() As EntityCollection(Of LocationIdentity_DefaultGateway)
        Get
            ' The relationship and role strings repeat those in the attribute above and must be
            ' changed together with them and with the setter below.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of LocationIdentity_DefaultGateway)("MDT2008TestModel.FK_LocationIdentity", "LocationIdentity_DefaultGateway")
        End Get
        Set(ByVal value As EntityCollection(Of LocationIdentity_DefaultGateway))
            If (value IsNot Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of LocationIdentity_DefaultGateway)("MDT2008TestModel.FK_LocationIdentity", "LocationIdentity_DefaultGateway", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' This relationship name has no FK_ prefix, and the property name is plural while the role is
    ''' singular; getter and setter must both use the role LocationIdentity_ADSite.
    ''' </summary>
    <EdmRelationshipNavigationProperty("MDT2008TestModel", "LocationIdentityLocationIdentity_ADSite", "LocationIdentity_ADSite")>
    <XmlIgnore()>
    <DataMember()>
    <SoapIgnore()>
    Public Property LocationIdentity_ADSites() As EntityCollection(Of LocationIdentity_ADSite)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of LocationIdentity_ADSite)("MDT2008TestModel.LocationIdentityLocationIdentity_ADSite", "LocationIdentity_ADSite")
        End Get
        Set(ByVal value As EntityCollection(Of LocationIdentity_ADSite))
            ' Nothing is ignored instead of emptying the collection.
            If (value IsNot Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of LocationIdentity_ADSite)("MDT2008TestModel.LocationIdentityLocationIdentity_ADSite", "LocationIdentity_ADSite", value)
            End If
        End Set
    End Property

    #End Region
End Class
