Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Advertisements specify which task sequences should run on which computers.
''' </summary>
Public Class SMS_Advertisement
    Inherits SMS_BaseClass

    ''' <summary>
    ''' Determines whether the advertisement has been updated and if a client actions need to be performed.
    ''' </summary>
    Public Enum enuActionInProgess
        ''' <summary>
        ''' None is 0, so a new instance starts with no action pending.
        ''' </summary>
        None
        Update
        Add
    End Enum

    ''' <summary>
    ''' Defines the behavior of the advertised program.
    ''' </summary>
    <Flags()>
    Public Enum enuAdvertFlags
        ''' <summary>
        ''' Each value is a single bit, so they combine with Or: IMMEDIATE Or ONSYSTEMSTARTUP is
        ''' 32 + 256 = 288.
        ''' </summary>
        IMMEDIATE = 32
        ONSYSTEMSTARTUP = 256
        ONUSERLOGON = 512
        ONUSERLOGOFF = 1024
        WINDOWS_CE = 32768
        DONOT_FALLBACK = 131072
        ENABLE_TS_FROM_CD_AND_PXE = 262144
        OVERRIDE_SERVICE_WINDOW = 1048576
        REBOOT_OUTSIDE_OF_SERVICE_WINDOWS = 2097152
        WAKE_ON_LAN_ENABLED = 4194304
        SHOW_PROGRESS = 8388608
        NO_DISPLAY = 33554432
        ONSLOWNET = 67108864
    End Enum

    ''' <summary>
    ''' Determines the behavior of the advertised program on a device.
    ''' </summary>
    <Flags()>
    Public Enum enuDeviceFlags
        ''' <summary>
        ''' These numbers also occur in enuAdvertFlags (33554432 is NO_DISPLAY there), so keep
        ''' them in DeviceFlags only.
        ''' </summary>
        Assign_Always = 16777216
        Assign_HighBandwidth_Only = 33554432
        Assign_Docked_Only = 67108864
    End Enum

    ''' <summary>
    ''' Indicates the advertisement priority
    ''' </summary>
    Public Enum enuPriority
        ''' <summary>
        ''' A lower number means a higher priority.
        ''' </summary>
        High = 1
        Normal = 2
        Low = 3
    End Enum

    ''' <summary>
    ''' Determines the behaviour of the advertised program on systems that are enabled for software distribution.
    ''' </summary>
    <Flags()>
    Public Enum enuRemoteClientFlags
        ''' <summary>
        ''' Bit values; a stored value is the sum of set options, e.g. BATTERY_POWER Or
        ''' RUN_FROM_CD = 3.
        ''' </summary>
        BATTERY_POWER = 1
        RUN_FROM_CD = 2
        DOWNLOAD_FROM_CD = 4
        RUN_FROM_LOCAL_DISPPOINT = 8
        DOWNLOAD_FROM_LOCAL_DISPPOINT = 16
        DONT_RUN_NO_LOCAL_DISPPOINT = 32
        DOWNLOAD_FROM_REMOTE_DISPPOINT = 64
        RUN_FROM_REMOTE_DISPPOINT = 128
        DOWNLOAD_ON_DEMAND_FROM_LOCAL_DP = 256
        DOWNLOAD_ON_DEMAND_FROM_REMOTE_DP = 512
        BALLOON_REMINDERS_REQUIRED = 1024
        RERUN_ALWAYS = 2048
        RERUN_NEVER = 4096
        RERUN_IF_FAILED = 8192
        RERUN_IF_SUCCEEDED = 16384
    End Enum

    ''' <summary>
    ''' Define how the presentation time, expiration time, the availability letter, and the mandatory letter are applied.
    ''' </summary>
    <Flags()>
    Public Enum enuTimeFlags
        ENABLE_PRESENT = 1
        ENABLE_EXPIRATION = 2
        ENABLE_AVAILABLE = 4
        ENABLE_UNAVAILABLE = 8
        ENABLE_MANDATORY = 16
        ''' <summary>
        ''' Each GMT flag is its ENABLE flag shifted left 8 bits: ENABLE_PRESENT 1 pairs with
        ''' GMT_PRESENT 256, ENABLE_MANDATORY 16 with 4096.
        ''' </summary>
        GMT_PRESENT = 256
        GMT_EXPIRATION = 512
        GMT_AVAILABLE = 1024
        GMT_UNAVAILABLE = 2048
        GMT_MANDATORY = 4096
    End Enum

#Region "Properties"
    Public Property ActionInProgress As enuActionInProgess
    Public Property AdvertFlags As enuAdvertFlags

    ''' <summary>
    ''' Identifies the advertisement and is what Keys reports.
    ''' </summary>
    <Key>
    Public Property AdvertisementID As String

    <Required>
    Public Property AdvertisementName As String

    ''' <summary>
    ''' Left out of default requests; see LazyProperties.
    ''' </summary>
    <Lazy()>
    Public Property AssignedSchedule As SMS_ScheduleToken()

    <Lazy()>
    Public Property AssignedScheduleEnabled As Boolean

    <Lazy()>
    Public Property AssignedScheduleIsGMT As Boolean

    Public Property AssignmentID As Integer


    <Required>
    Public Property CollectionID As String

    Public Property Comment As String
    Public Property DeviceFlags As enuDeviceFlags
    Public Property ExpirationTime As DateTime

    <Lazy()>
    Public Property ExpirationTimeEnabled As Boolean


    <Lazy()>
    Public Property ExpirationTimeIsGMT As Boolean

    Public Property HierarchyPath As String
    ''' <summary>
    ''' New advertisements include subcollections unless this is cleared.
    ''' </summary>
    Public Property IncludeSubCollection As Boolean = True

    <Lazy()>
    Public Property ISVData As Byte()

    ''' <summary>
    ''' Held apart from ISVData, so it is not taken from the array length.
    ''' </summary>
    <Lazy()>
    Public Property ISVDataSize As Integer
    Public Property MandatoryCountdown As Integer


    <Required>
    Public Property PackageID As String

    Public Property PresentTime As Date

    ''' <summary>
    ''' Starts as True, unlike the other lazy Booleans, which start False.
    ''' </summary>
    <Lazy()>
    Public Property PresentTimeEnabled As Boolean = True

    <Lazy()>
    Public Property PresentTimeIsGMT As Boolean
    Public Property Priority As enuPriority


    <Required>
    Public Property ProgramName As String
    Public Property RemoteClientFlags As enuRemoteClientFlags
    Public Property SourceSite As String
    Public Property TimeFlags As enuTimeFlags
#End Region
End Class
