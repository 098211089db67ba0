' Describes a system resource by extending SMS_Resource, so ResourceID comes from the base class
' while this class adds client, network, agent and directory details. Many properties are String
' arrays so one system can hold several values. Two small enums name the client codes.
Imports SelraVik.ConfigMgr.WMI.Core
Imports System.ComponentModel

Public Class SMS_R_System
    Inherits SMS_Resource

    Public Enum enuClient
        NotInstalled = 0
        Installed = 1
    End Enum

    ''' <summary>
    ''' Legacy has no Description attribute, so reading one for that member finds nothing; the other
    ''' two members carry display text with spaces.
    ''' </summary>
    Public Enum enuClientType
        Legacy = 0
        <Description("Advanced Client")> _
        AdvancedClient = 1
        <Description("Device Client")> _
        DeviceClient = 2
    End Enum

    ''' <summary>
    ''' Active and Obsolete are plain Integers rather than Booleans or enums, so any value is kept
    ''' as given.
    ''' </summary>
    Public Property Active As Integer
    Public Property ADSiteName As String
    ''' <summary>
    ''' Array properties such as this one stay Nothing, not empty, until assigned.
    ''' </summary>
    Public Property AgentName As String()
    Public Property AgentSite As String()
    Public Property AgentTime As DateTime()
    Public Property Client As enuClient
    Public Property ClientType As enuClientType
    Public Property ClientVersion As String
    Public Property CPUType As String
    Public Property CreationDate As DateTime
    Public Property HardwareID As String
    Public Property IPAddresses As String()
    Public Property IPSubnets As String()
    Public Property IPXAddresses As String()
    Public Property IPXNetworkNumbers As String()
    Public Property LastLogonUserDomain As String
    Public Property LastLogonUserName As String
    Public Property MACAddresses As String()
    Public Property Name As String
    Public Property NetbiosName As String
    Public Property Obsolete As Integer
    Public Property OperatingSystemNameandVersion As String
    Public Property PreviousSMSUUID As String
    Public Property ResourceDomainORWorkgroup As String
    Public Property ResourceNames As String()
    ''' <summary>
    ''' Reuses the resource type enum declared on SMS_ResourceMap.
    ''' </summary>
    Public Property ResourceType As SMS_ResourceMap.enuResourceType
    Public Property SMSAssignedSites As String()
    Public Property SMSInstalledSites As String()
    Public Property SMSUniqueIdentifier As String
    Public Property SMSUUIDChangeDate As DateTime
    Public Property SNMPCommunityname As String
    Public Property SystemContainerName As String()
    Public Property SystemGroupName As String()
    Public Property SystemOUName As String()
    Public Property SystemRoles As String()

End Class
