''' <summary>
''' Plain holders for directory topology. Site, Domain and Forest refer to one another by name
''' strings, not by object references. Their list properties start empty, so callers can add to them
''' or String.Join them without a null check.
''' </summary>
Public Class Site
    Public Property Name As String
    Public Property Location As String
    Public Property DomainControllers As New List(Of String)
    Public Property BridgeheadServers As New List(Of String)
    Public Property Subnets As New List(Of String)
    Public Property Domains As New List(Of String)
End Class

Public Class Domain
    Public Property Name As String
    Public Property Forest As String
    ''' <summary>
    ''' The tests expect this to stay Nothing for the forest root domain.
    ''' </summary>
    Public Property Parent As String
    Public Property Children As New List(Of String)
    Public Property DomainControllers As New List(Of String)
    Public Property DomainMode As String
    Public Property InfrastructureRoleOwner As String
    Public Property PdcRoleOwner As String
    Public Property RidRoleOwner As String
End Class

Public Class Forest
    Public Property Name As String
    Public Property RootDomain As String
    Public Property SchemaRoleOwner As String
    Public Property NamingRoleOwner As String
    Public Property Domains As New List(Of String)
End Class
