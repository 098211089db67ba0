' Describes a program inside a package as a property bag derived from SMS_BaseClass, with flag
' enums that name its bit options. A program is identified by two Key properties together,
' PackageID and ProgramName.
Imports Microsoft.VisualBasic
Imports SelraVik.ConfigMgr.WMI.Core
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel

Public Class SMS_Program
    Inherits SMS_BaseClass

    Public Enum enuActionInProgress
        None = 0
        Update = 1
        Add = 2
        Delete = 3
    End Enum

    ''' <summary>
    ''' Bits combine, e.g. Assign_Always Or Assign_Docked_Only gives &amp;H5000000.
    ''' </summary>
    <Flags()> _
    Public Enum enuDeviceFlags
        Assign_Always = &H1000000
        Assign_HighBandwidth_Only = &H2000000
        Assign_Docked_Only = &H4000000
    End Enum

    ''' <summary>
    ''' Members combine bitwise, e.g. UNATTENDED Or ADMINRIGHTS gives &amp;HA000. This enum is not
    ''' the declared type of ProgramFlags.
    ''' </summary>
    <Flags()> _
    Public Enum enuProgramFlags
        AUTHORIZED_DYNAMIC_INSTALL = &H1
        USECUSTOMPROGRESSMSG = &H2
        DEFAULT_PROGRAM = &H10
        DISABLEMOMALERTONRUNNING = &H20
        MOMALERTONFAIL = &H40
        RUN_DEPENDANT_ALWAYS = &H80
        WINDOWS_CE = &H100
        COUNTDOWN = &H400
        FORCERERUN = &H800
        DISABLED = &H1000
        UNATTENDED = &H2000
        USERCONTEXT = &H4000
        ADMINRIGHTS = &H8000
        EVERYUSER = &H10000
        NOUSERLOGGEDIN = &H20000
        OKTOQUIT = &H40000
        OKTOREBOOT = &H80000
        USEUNCPATH = &H100000
        PERSISTCONNECTION = &H200000
        RUNMINIMIZED = &H400000
        RUNMAXIMIZED = &H800000
        HIDEWINDOW = &H1000000
        OKTOLOGOFF = &H2000000
        RUNACCOUNT = &H4000000
        ANY_PLATFORM = &H8000000
        STILL_RUNNING = &H10000000
        SUPPORT_UNINSTALL = &H20000000
        PLATFORM_NOT_SUPPORTED = &H40000000
    End Enum

    Public Property ActionInProgress As enuActionInProgress
    Public Property ApplicationHierarchy As String
    Public Property CommandLine As String
    Public Property Comment As String
    Public Property DependentProgram As String
    Public Property Description As String
    ''' <summary>
    ''' Typed as enuDeviceFlags, unlike ProgramFlags, so HasFlag works on it directly.
    ''' </summary>
    Public Property DeviceFlags As enuDeviceFlags
    Public Property DiskSpaceReq As String
    Public Property DriveLetter As String
    Public Property Duration As Integer
    <LazyAttribute()> _
    Public Property ExtendedData As Byte()
    <LazyAttribute()> _
    Public Property ExtendedDataSize As Integer
    Public Property Icon As Byte()
    Public Property IconSize As Integer
    <LazyAttribute()> _
    Public Property ISVData As Byte()
    <LazyAttribute()> _
    Public Property ISVDataSize As Integer
    Public Property MSIFilePath As String
    Public Property MSIProductID As String
    ''' <summary>
    ''' One half of the composite key: two programs may share a PackageID as long as their
    ''' ProgramName differs.
    ''' </summary>
    <Key()> _
    Public Property PackageID As String
    ''' <summary>
    ''' Declared as Integer, so testing a member needs a conversion, e.g. CType(ProgramFlags,
    ''' enuProgramFlags).HasFlag(enuProgramFlags.DISABLED) checks &amp;H1000.
    ''' </summary>
    Public Property ProgramFlags As Integer
    <Key()> _
    Public Property ProgramName As String
    Public Property RemovalKey As String
    Public Property Requirements As String
    ''' <summary>
    ''' Array of SMS_OS_Details that stays Nothing until assigned, so check it before iterating.
    ''' </summary>
    Public Property SupportedOperatingSystems As SMS_OS_Details()
    Public Property WorkingDirectory As String

End Class
