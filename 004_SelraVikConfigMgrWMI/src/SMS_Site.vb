' Describes a site row keyed by SiteCode, with build, server, reporting-site, status and type
' fields. Its enuType is reused by SMS_SCI_SiteDefinition.SiteType. The property defaults describe
' a new active secondary site that has a create request pending.
#Region "Imports"

Imports SelraVik.WMI
Imports System.ComponentModel.DataAnnotations

#End Region

Public Class SMS_Site
    Inherits SMS_BaseClass

    ''' <summary>
    ''' READY is 1, and the other requests run in order from 1001 to 1008.
    ''' </summary>
    Public Enum enuRequestedStatus
        READY = 1
        SEC_REQUEST_CREATE = 1001
        SEC_REQUEST_CREATE_CD = 1002
        SEC_CREATION_STARTED = 1003
        SEC_REQUEST_UPGRADE = 1004
        SEC_REQUEST_UPGRADE_CD = 1005
        SEC_UPGRADE_STARTED = 1006
        SEC_REQUEST_DEINSTALL = 1007
        SEC_DEINSTALL_STARTED = 1008
    End Enum

    Public Enum enuStatus
        Active = 1
        Pending = 2
        Failed = 3
        Deleted = 4
        Upgrade = 5
    End Enum

    Public Enum enuType
        Secondary = 1
        Primary = 2
    End Enum

    Public Property BuildNumber As Int32
    Public Property InstallDir As String
    Public Property ReportingSiteCode As String
    ''' <summary>
    ''' Defaults to SEC_REQUEST_CREATE (1001) rather than READY.
    ''' </summary>
    Public Property RequestedStatus As enuRequestedStatus = enuRequestedStatus.SEC_REQUEST_CREATE
    Public Property ServerName As String
    <Key> Public Property SiteCode As String
    Public Property SiteName As String
    Public Property Status As enuStatus = enuStatus.Active
    Public Property TimeZoneInfo As String
    ''' <summary>
    ''' Defaults to Secondary (1).
    ''' </summary>
    Public Property Type As enuType = enuType.Secondary
    Public Property Version As String


End Class
