' Maps the LocationIdentity_DefaultGateway entity, keyed by ID together with the DefaultGateway
' string, and links it to its LocationIdentity over FK_LocationIdentity. It follows the same rules
' as the AD-site entity. Both key setters skip notification on an unchanged value, the key string
' refuses Nothing, and the parent is reachable as an object or as the raw EntityReference. The
' parent's LocationIdentity_DefaultGateway collection is the other end of the same relationship.
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<Serializable()>
<DataContract(IsReference:=True)>
<EdmEntityType(NamespaceName:="MDT2008TestModel", Name:="LocationIdentity_DefaultGateway")>
Partial Public Class LocationIdentity_DefaultGateway
    Inherits EntityObject

    Private _ID As Integer
    Private _DefaultGateway As String

    #Region "Factory Method"

    ''' <summary>
    ''' Both composite key parts are passed in because neither accepts Nothing; the parent link is
    ''' not set here.
    ''' </summary>
    Public Shared Function CreateLocationIdentity_DefaultGateway(ByVal id As Integer, ByVal defaultGateway As String) As LocationIdentity_DefaultGateway
        Dim gateway As LocationIdentity_DefaultGateway = New LocationIdentity_DefaultGateway()
        gateway.ID = id
        gateway.DefaultGateway = defaultGateway
        Return gateway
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
    <EdmScalarProperty(EntityKeyProperty:=True, IsNullable:=False)>
    Public Property DefaultGateway() As String
        Get
            Return _DefaultGateway
        End Get
        Set(ByVal value As String)
            ' The comparison guards key notifications, so assigning the gateway string already
            ' held does nothing.
            If (_DefaultGateway <> value) Then
                ReportPropertyChanging("DefaultGateway")
                ' False rejects Nothing for this required key column.
                _DefaultGateway = StructuralObject.SetValidValue(value, False)
                ReportPropertyChanged("DefaultGateway")
            End If
        End Set
    End Property

    #End Region
    #Region "Navigation Properties"

    <DataMember()>
    <XmlIgnore()>
    <EdmRelationshipNavigationProperty("MDT2008TestModel", "FK_LocationIdentity", "LocationIdentity")>
    <SoapIgnore()>
    Public Property LocationIdentity() As LocationIdentity
        Get
            ' Value is Nothing until the parent LocationIdentity is loaded or attached.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of LocationIdentity)("MDT2008TestModel.FK_LocationIdentity", "LocationIdentity").Value
        End Get
        Set(ByVal value As LocationIdentity)
            ' Setting Nothing removes the link; the reference setter below cannot, since it
            ' ignores Nothing.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of LocationIdentity)("MDT2008TestModel.FK_LocationIdentity", "LocationIdentity").Value = value
        End Set
    End Property

    <DataMember()>
    <Browsable(False)>
    Public Property LocationIdentityReference() As EntityReference(Of LocationIdentity)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of LocationIdentity)("MDT2008TestModel.FK_LocationIdentity", "LocationIdentity")
        End Get
        Set(ByVal value As EntityReference(Of LocationIdentity))
            ' A non-null reference is attached through InitializeRelatedReference, as when a
            ' deserialized object restores its link.
            If (value IsNot Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of LocationIdentity)("MDT2008TestModel.FK_LocationIdentity", "LocationIdentity", value)
            End If
        End Set
    End Property

    #End Region
End Class
