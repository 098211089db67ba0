' Describes a roaming-boundary site-control item holding boundary details, display names, flags
' and a type per boundary.
Imports System.ComponentModel
Imports System.Management
Imports SelraVik.WMI

Public Class SMS_SCI_RoamingBoundary
    Inherits SMS_SiteControlItem

    ''' <summary>
    ''' Members have the implicit values 0 to 3, and each Description gives the display text.
    ''' </summary>
    Public Enum enuType
        <Description("IP Subnets")> IPSubnets
        <Description("AD Site Name")> ADSiteName
        <Description("IP Ranges")> IPRanges
        <Description("IPv6 Prefixes")> IPv6Prefixes
    End Enum

    Public Property Details As String()
    Public Property DisplayNames As String()
    Public Property Flags As Int32
    Public Property IncludeSiteBoundary As Boolean
    Public Property Types As enuType()
End Class
