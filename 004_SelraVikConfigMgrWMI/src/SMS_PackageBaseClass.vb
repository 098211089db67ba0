' Describes a package as a property bag derived from SMS_BaseClass, with nested enums that name
' its numeric codes. Two of these enums carry the Flags attribute, so PkgFlags and PkgSourceFlag
' may hold several members ORed together. PackageID is the only property marked Key. Several
' properties start from non-zero defaults, so a newly constructed instance is not all zeros.
Imports Microsoft.VisualBasic
Imports SelraVik.ConfigMgr.WMI.Core
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel


Public Class SMS_PackageBaseClass
    Inherits SMS_BaseClass

    Public Enum enuActionInProgress
        None = 0
        Update = 1
        Add = 2
        Delete = 3
    End Enum

    ''' <summary>
    ''' Values are not contiguous: 0, then 3 to 6, then 257 to 259. Casting any other integer still
    ''' succeeds but yields a value with no named member.
    ''' </summary>
    Public Enum enuPackageType
        RegularSoftwareDistributionPackage = 0
        DriverPackage = 3
        TaskSequencePackage = 4
        SoftwareUpdatePackage = 5
        DeviceSettingsPackage = 6
        ImagePackage = 257
        BootImagePackage = 258
        OperatingSystemInstallPackage = 259
    End Enum

    ''' <summary>
    ''' Members combine bitwise, e.g. DO_NOT_DOWNLOAD Or PERSIST_IN_CACHE gives &amp;H3000000. Test
    ''' a single bit with HasFlag or an And mask rather than equality.
    ''' </summary>
    <Flags()> _
    Public Enum enuPkgFlags
        DO_NOT_DOWNLOAD = &H1000000
        PERSIST_IN_CACHE = &H2000000
        USE_BINARY_DELTA_REP = &H4000000
        NO_PACKAGE = &H10000000
        USE_SPECIAL_MIF = &H20000000
        DISTRIBUTE_ON_DEMAND = &H40000000
    End Enum

    <Flags()> _
    Public Enum enuPkgSourceFlag
        STORAGE_NEEDS_SPECIFYING = &H1
        STORAGE_NO_SOURCE = &H2
        STORAGE_DIRECT = &H4
        STORAGE_COMPRESS = &H8
        STORAGE_LOCAL = &H10
    End Enum

    ''' <summary>
    ''' ToString returns the member name, such as MS_LAN, while the Description attribute holds a
    ''' different text, such as ADDR_LAN(MS_LAN). Code that wants the latter must read the
    ''' attribute.
    ''' </summary>
    Public Enum enuPreferedAddressType
        <Description("ADDR_NONE")> _
        ADDR_NONE = 0
        <Description("ADDR_LAN(MS_LAN)")> _
        MS_LAN = 1
        <Description("ADDR_MAPI(MS_MAPI)")> _
        MS_MAPI = 2
        <Description("ADDR_RAS_ASYNC(MS_ASYNC_RAS)")> _
        MS_ASYNC_RAS = 3
        <Description("ADDR_RAS_ISDN(MS_ISDN_RAS)")> _
        MS_ISDN_RAS = 4
        <Description("ADDR_RAS_X25(MS_X25_RAS)")> _
        MS_X25_RAS = 5
        <Description("ADDR_RAS_SNA(MS_SNA_RAS)")> _
        MS_SNA_RAS = 6
        <Description("ADDR_SNA_BATCH(MS_BATCH_SNA)")> _
        MS_BATCH_SNA = 7
        <Description("ADDR_SNA_INTER(MS_INTER_SNA)")> _
        MS_INTER_SNA = 8
        <Description("ADDR_COURIER(MS_COURIER)")> _
        MS_COURIER = 9
    End Enum

    Public Enum enuShareType
        Common = 1
        Specific = 2
    End Enum

    Public Property ActionInProgess As enuActionInProgress
    <LazyAttribute()> _
    Public Property AlternateContentProviders As String
    Public Property Description As String
    <LazyAttribute()> _
    Public Property ExtendedData As Byte()
    <LazyAttribute()> _
    Public Property ExtendedDataSize As Integer
    ''' <summary>
    ''' Because of these defaults, a new instance has a delay of 5, 2 retries and forced disconnect
    ''' turned off until they are set otherwise.
    ''' </summary>
    Public Property ForcedDisconnectDelay As Integer = 5
    Public Property ForcedDisconnectEnabled As Boolean = False
    Public Property ForcedDisconnectNumRetries As Integer = 2
    Public Property Icon As Byte()
    <LazyAttribute()> _
    Public Property IconSize As Integer
    Public Property IgnoreAddressSchedule As Boolean = False
    <LazyAttribute()> _
    Public Property ISVData As Byte()
    <LazyAttribute()> _
    Public Property ISVDataSize As Integer
    Public Property Language As String
    Public Property LastRefreshTime As DateTime
    Public Property Manufacturer As String
    Public Property MIFFilename As String
    Public Property MIFName As String
    Public Property MIFPublisher As String
    Public Property MIFVersion As String
    Public Property Name As String
    ''' <summary>
    ''' The DataAnnotations Key attribute marks PackageID as the identity of a package.
    ''' </summary>
    <Key()> _
    Public Property PackageID As String
    Public Property PackageType As enuPackageType
    Public Property PkgFlags As enuPkgFlags
    ''' <summary>
    ''' A new package starts as STORAGE_NEEDS_SPECIFYING (&amp;H1), not the zero value of the flags
    ''' enum.
    ''' </summary>
    Public Property PkgSourceFlag As enuPkgSourceFlag = enuPkgSourceFlag.STORAGE_NEEDS_SPECIFYING
    Public Property PkgSourcePath As String
    ''' <summary>
    ''' Held as a String rather than as enuPreferedAddressType, so no conversion to or from that
    ''' enum happens here.
    ''' </summary>
    Public Property PreferredAddressType As String
    Public Property Priority As SMS_Advertisement.enuPriority
    <LazyAttribute()> _
    Public Property RefreshPkgSourceFlag As Boolean = False
    <LazyAttribute()> _
    Public Property RefreshSchedule As SMS_ScheduleToken()
    Public Property ShareName As String
    Public Property ShareType As enuShareType = enuShareType.Common
    Public Property SourceDate As DateTime
    Public Property SourceSite As String
    Public Property SourceVersion As Integer
    Public Property StoredPkgPath As String
    Public Property StoredPkgVersion As Integer
    Public Property Version As String

End Class
