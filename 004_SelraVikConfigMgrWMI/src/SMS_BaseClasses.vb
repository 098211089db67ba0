' Plain data classes that each hold the fields of one record, plus small enums for coded fields.
' Properties marked Key identify a record; where a class has several, only the full combination
' identifies it. Constructors only set starting values, so new instances carry defaults until
' other code assigns real ones. Most classes derive from SMS_BaseClass, a few stand alone, and
' some hold arrays of another class, such as variables or service windows, in properties marked
' LazyAttribute.
Imports System.ComponentModel.DataAnnotations

Public Class SMS_CollectionSettings
    Inherits SMS_BaseClass


    ''' <summary>
    ''' Numeric settings start at non-zero values even while their Enabled flags are False, so a
    ''' fresh instance never carries a zero interval or countdown.
    ''' </summary>
    Public Sub New()
        Me.CollectionVariablePrecedence = 1
        Me.LocaleID = 1033
        Me.PollingInterval = 5
        Me.PollingIntervalEnabled = False
        Me.RebootCountdown = 5
        Me.RebootCountdownEnabled = False
        Me.RebootCountdownFinalWindow = 5
    End Sub

    ''' <summary>
    ''' As the only Key, CollectionID alone identifies a settings record.
    ''' </summary>
    <Key>
    Public Property CollectionID As String

    Public Property CollectionVariablePrecedence As Integer

    ''' <summary>
    ''' No constructor assigns this array, so it is Nothing on a new instance until code sets it;
    ''' callers must check before looping over it.
    ''' </summary>
    <LazyAttribute>
    Public Property CollectionVariables As SMS_CollectionVariable()

    Public Property LastModificationTime As Date

    Public Property LocaleID As Integer

    Public Property PollingInterval As Integer

    Public Property PollingIntervalEnabled As Boolean

    Public Property RebootCountdown As Integer

    Public Property RebootCountdownEnabled As Boolean

    Public Property RebootCountdownFinalWindow As Integer

    <LazyAttribute>
    Public Property ServiceWindows As SMS_ServiceWindow()

    Public Property SourceSite As String
End Class

Public Class SMS_CollectionVariable
    Inherits SMS_BaseClass

    Public Property IsMasked As Boolean

    Public Property Name As String

    Public Property Value As String

    ''' <summary>
    ''' Assigning False repeats the Boolean default; it only makes the unmasked starting state
    ''' explicit.
    ''' </summary>
    Public Sub New()
        Me.IsMasked = False
    End Sub
End Class

Public Class SMS_CollectToSubCollect
    Inherits SMS_BaseClass

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Both IDs are Keys, so one instance stands for one parent-to-sub link, and the same
    ''' subCollectionID can appear once under each of several parents.
    ''' </summary>
    <Key>
    Public Property parentCollectionID As String

    <Key>
    Public Property subCollectionID As String

End Class

Public Class SMS_ComponentSummarizer
    Inherits SMS_BaseClass

    Public Sub New()

    End Sub

    Public Property AvailabilityState As Integer

    <Key>
    Public Property ComponentName As String

    Public Property ComponentType As String

    Public Property Errors As Integer

    Public Property HeartbeatInterval As Integer

    Public Property Infos As Integer

    Public Property LastContacted As Date

    Public Property LastHeartbeat As Date

    Public Property LastStarted As Date

    <Key>
    Public Property MachineName As String

    Public Property NextScheduledTime As Date

    <Key>
    Public Property SiteCode As String

    Public Property State As enuState

    Public Property Status As enuStatus

    ''' <summary>
    ''' The identity is the combination of all four Key properties, TallyInterval included, so
    ''' two records that differ only in tally interval count as distinct.
    ''' </summary>
    <Key>
    Public Property TallyInterval As String

    Public Property Type As enuType

    Public Property Warnings As Integer


    ''' <summary>
    ''' With no explicit values the members number from zero: STOPPED = 0, STARTED = 1, up to
    ''' DE_INSTALLING = 5. STARTED is bracketed as an escaped identifier, which does not change its
    ''' value.
    ''' </summary>
    Public Enum enuState
        STOPPED
        [STARTED]
        PAUSED
        INSTALLING
        RE_INSTALLING
        DE_INSTALLING
    End Enum

    ''' <summary>
    ''' Numbered OK = 0, Warning = 1, Critical = 2, so a new instance reports OK until Status is
    ''' assigned.
    ''' </summary>
    Public Enum enuStatus
        OK
        Warning
        Critical
    End Enum

    ''' <summary>
    ''' AUTOSTARTING = 0, so a new instance reads as AUTOSTARTING until Type is set.
    ''' </summary>
    Public Enum enuType
        AUTOSTARTING
        SCHEDULED
        MANUAL
    End Enum


End Class

Public Class SMS_DistributionPoint
    Inherits SMS_BaseClass


    Public Sub New()
        Me.BitsEnabled = False
        Me.IsPeerDP = False
        Me.IsProtected = False
    End Sub

    Public Property BitsEnabled As Boolean

    Public Property IsPeerDP As Boolean

    Public Property IsProtected As Boolean

    ''' <summary>
    ''' ISVDataSize is a separate property; nothing here keeps it equal to ISVData.Length, so code
    ''' that sets one must set the other.
    ''' </summary>
    <LazyAttribute>
    Public Property ISVData As Byte()

    <LazyAttribute>
    Public Property ISVDataSize As Integer

    Public Property LastRefreshTime As String

    <Key>
    Public Property PackageID As String

    Public Property RefreshNow As Boolean

    Public Property ResourceType As String

    <Key>
    Public Property ServerNALPath As String

    <Key>
    Public Property SiteCode As String

    Public Property SiteName As String

    Public Property SourceSite As String

    Public Property Status As enuStatus


    ''' <summary>
    ''' None = 0 is the value a new instance holds, since the constructor leaves Status unset.
    ''' </summary>
    Public Enum enuStatus
        None
        Updated
        Added
        Deleted
    End Enum
End Class

Public Class SMS_Driver_Details

    Public Sub New()

    End Sub

    Public Property ID As Integer

    Public Property SourcePath As String

End Class

Public Class SMS_EmbeddedProperty

    Public Sub New()

    End Sub

    ''' <summary>
    ''' ItemType is the only Key, so PropertyName does not count toward identity.
    ''' </summary>
    <Key>
    Public Property ItemType As String

    Public Property PropertyName As String

    Public Property Value As Integer

    Public Property Value1 As String

    Public Property Value2 As String

End Class

Public Class SMS_EmbeddedPropertyList

    Public Sub New()

    End Sub

    <Key>
    Public Property ItemType As String

    Public Property PropertyListName As String

    Public Property Values As String()

End Class

Public Class SMS_ExtendedStatus
    Inherits SelraVik.WMI.__ExtendedStatus

    Public Sub New()

    End Sub

    Public Property CauseInfo As String

    ''' <summary>
    ''' UInteger lets codes with the high bit set, such as 2147483648 or above, be stored without
    ''' turning negative.
    ''' </summary>
    Public Property ErrorCode As UInteger

    Public Property File As String

    Public Property Line As Integer

    Public Property ObjectInfo As String

    Public Property SQLMessage As String

    Public Property SQLSeverity As Integer

    Public Property SQLStatus As Integer

End Class

Public Class SMS_FullCollectionMembership
    Inherits SMS_BaseClass

    Public Sub New()

    End Sub

    Public Property ClientType As enuClientType

    ''' <summary>
    ''' With ResourceID also a Key, identity is one resource within one collection, so the same
    ''' ResourceID can appear once per collection.
    ''' </summary>
    <Key>
    Public Property CollectionID As String

    Public Property Domain As String

    Public Property IsActive As Boolean

    Public Property IsAlwaysInternet As Boolean

    ''' <summary>
    ''' Unlike the Boolean flags around it, IsApproved is an Integer and can hold values other than
    ''' 0 and 1.
    ''' </summary>
    Public Property IsApproved As Integer

    Public Property IsAssigned As Boolean

    Public Property IsBlocked As Boolean

    Public Property IsClient As Boolean

    Public Property IsDecommissioned As Boolean

    Public Property IsDirect As Boolean

    Public Property IsInternetEnabled As Boolean

    Public Property IsObsolete As Boolean

    Public Property Name As String

    <Key>
    Public Property ResourceID As Integer

    Public Property ResourceType As enuResourceType

    Public Property Sitecode As String

    Public Property SMSID As String


    ''' <summary>
    ''' Numbering starts at 1, so a new instance's ClientType of 0 matches no named member.
    ''' </summary>
    Public Enum enuClientType
        Device = 1
        Client = 2
    End Enum

    ''' <summary>
    ''' Numbering starts at 2, so the default 0 and 1 have no member name.
    ''' </summary>
    Public Enum enuResourceType
        UnknownComputer = 2
        UserGroup = 3
        User = 4
        System = 5
    End Enum
End Class

Public Class SMS_Identification
    Inherits SMS_BaseClass


    Public Sub New()

    End Sub

    Public Property LocaleID As Integer

    Public Property ServiceAccountname As String

    Public Property SMSBuildNumber As Integer

    Public Property SMSMinBuildNumber As Integer

    Public Property SMSProviderServer As String

    Public Property SMSSiteServer As String

    Public Property SMSVersion As String

    <Key>
    Public Property ThisSiteCode As String

    Public Property ThisSiteName As String

End Class

Public Class SMS_MachineSettings
    Inherits SMS_BaseClass


    Public Sub New()
        Me.LocaleID = 1033
    End Sub

    Public Property LastModificationTime As Date

    Public Property LocaleID As Integer

    <LazyAttribute>
    Public Property MachineVariables As SMS_MachineVariable()

    <Key>
    Public Property ResourceID As Integer

    ''' <summary>
    ''' Under DataAnnotations validation, Nothing, an empty string or whitespace fails Required, and
    ''' a value of four or more characters such as "ABCD" fails the three-character maximum.
    ''' </summary>
    <Required>
    <StringLength(3)>
    Public Property SourceSite As String

End Class

Public Class SMS_MachineVariable

    Public Sub New()

    End Sub

    Public Property IsMasked As Boolean

    ''' <summary>
    ''' Name is the Key, which SMS_CollectionVariable's Name is not.
    ''' </summary>
    <Key>
    Public Property Name As String

    Public Property Value As String

End Class

Public Class SMS_OS_Details
    Inherits SMS_BaseClass

    Public Sub New()

    End Sub

    Public Property MaxVersion As String

    Public Property MinVersion As String

    Public Property Name As String

    Public Property Platform As String
End Class

''' <summary>
''' Adds no members; all properties come from SMS_PackageBaseClass.
''' </summary>
Public Class SMS_Package
    Inherits SMS_PackageBaseClass

    Public Sub New()

    End Sub

End Class
