' Describes a site-definition site-control item holding a site's parent, server, install location,
' service and SQL account settings, keys, and embedded properties. Its site type reuses
' SMS_Site.enuType, so both classes share the same values. It adds no behaviour beyond
' SMS_SiteControlItem.
Imports System.ComponentModel
Imports System.Management
Imports SelraVik.WMI

Public Class SMS_SCI_SiteDefinition
    Inherits SMS_SiteControlItem

    ''' <summary>
    ''' The members take the values 0 to 4 from their order. Each Description gives its display
    ''' text.
    ''' </summary>
    Public Enum enuSiteServerPlatform
        <Description("PLATFORM_INTEL (X86)")> PLATFORM_INTEL
        <Description("PLATFORM_MAC (MAC)")> PLATFORM_MAC
        <Description("PLATFORM_ALPHA (ALPHA)")> PLATFORM_ALPHA
        <Description("PLATFORM_PPC (POWERPC)")> PLATFORM_PPC
        <Description("SMS_LOGON_POINT (SMS Logon Point)")> SMS_LOGON_POINT
    End Enum

    Public Property AddressPublicKey As String
    Public Property InstallDirectory As String
    Public Property ParentSiteCode As String
    Public Property PropLists As SMS_EmbeddedPropertyList()
    Public Property Props As SMS_EmbeddedProperty()
    Public Property ServiceAccount As String
    Public Property ServiceAccountDomain As String
    ''' <summary>
    ''' The password is held as plain string text in this property.
    ''' </summary>
    Public Property ServiceAccountPassword As String
    Public Property ServiceExchangeKey As String
    Public Property ServicePlaintextAccount As String
    Public Property ServicePublicKey As String
    Public Property SiteName As String
    Public Property SiteServerDomain As String
    Public Property SiteServerName As String
    Public Property SiteServerPlatform As enuSiteServerPlatform
    ''' <summary>
    ''' Defaults to Primary (2), while SMS_Site.Type defaults to Secondary (1).
    ''' </summary>
    Public Property SiteType As SMS_Site.enuType = SMS_Site.enuType.Primary
    Public Property SQLAccount As String
    Public Property SQLAccountPassword As String
    Public Property SQLDatabaseName As String
    Public Property SQLPublicKey As String
    Public Property SQLServerName As String
End Class
