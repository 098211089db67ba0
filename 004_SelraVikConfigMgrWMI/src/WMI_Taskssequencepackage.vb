Imports System.ComponentModel.DataAnnotations
Imports System.Management

Public Class SMS_TaskSequencePackage
    Inherits SMS_PackageBaseClass

#Region "Public Properties"

    ''' <summary>Gets or sets the boot image id.</summary>    
    <LazyAttribute()>
    Public Property BootImageID() As String

    ''' <summary>Gets or sets the category.</summary>    
    <LazyAttribute()>
    Public Property Category() As String

    ''' <summary>Gets or sets the custom progress MSG.</summary>    
    <LazyAttribute()>
    Public Property CustomProgressMsg() As String

    ''' <summary>Gets or sets the dependent program.</summary>    
    <LazyAttribute()>
    Public Property DependentProgram() As String

    ''' <summary>Gets or sets the duration.</summary>    
    Public Property Duration() As Integer

    ''' <summary>Gets or sets the defined programflags</summary>
    Public Property ProgramFlags() As enuProgramflags = 152084496

    ''' <summary>Gets or sets the referenced packages and programs.</summary>    
    <LazyAttribute()>
    Public Property References() As SMS_TaskSequence_Reference()

    ''' <summary>Gets or sets the reserved.</summary>    
    <LazyAttribute()>
    Public Property Reserved() As String

    ''' <summary>Gets or sets the Sequence.</summary>    
    <LazyAttribute()>
    Public Property Sequence() As String

    ''' <summary>Gets or sets the os.</summary>    
    <LazyAttribute()>
    Public Property SupportedOperatingSystems() As SMS_OS_Details()

    ''' <summary>Gets or sets the task sequence flags</summary>
    <LazyAttribute()>
    Public Property TaskSequenceFlags() As enuTaskSequenceFlags

    ''' <summary>Gets or sets the package type.</summary>    
    <LazyAttribute()>
    Public Property Type() As enuType


#End Region

#Region "Properties - Enums"

    ''' <summary>
    ''' The ProgramFlags default of 152084496 sets COUNTDOWN (16), USEUNCPATH (8192),
    ''' RUNMINIMIZED (32768) and ANY_PLATFORM (1048576). It also sets bits 16777216 and
    ''' 134217728, which no member here names. The enum is UInteger, so all 32 bits are
    ''' available.
    ''' </summary>
    <Flags> _
    Public Enum enuProgramflags As UInteger
        AUTHORIZED_DYNAMIC_INSTALL = 1
        USE_CUSTOM_PROGRESS_MSG = 2
        WINDOWS_CE = 4
        RUN_DEPENDANT_ALWAYS = 8
        COUNTDOWN = 16
        DISABLED = 32
        UNATTENDED = 64
        USERCONTEXT = 128
        ADMINRIGHTS = 256
        EVERYUSER = 512
        NOUSERLOGGEDIN = 1024
        OKTOQUIT = 2048
        OKTOREBOOT = 4096
        USEUNCPATH = 8192
        PERSISTCONNECTION = 16384
        RUNMINIMIZED = 32768
        RUNMAXIMIZED = 65536
        HIDEWINDOW = 131072
        OKTOLOGOFF = 262144
        RUNACCOUNT = 524288
        ANY_PLATFORM = 1048576
        STILL_RUNNING = 2097152
        SUPPORT_UNINSTALL = 4194304
        SHOW_IN_ARP = 8388608
    End Enum

    ''' <summary>
    ''' Only one flag is defined, so any other bit set in TaskSequenceFlags has no name here.
    ''' </summary>
    <Flags()> _
    Public Enum enuTaskSequenceFlags
        DANGLING_REF = &H1
    End Enum

    ''' <summary>
    ''' No member is zero, so an unset Type holds 0 and matches neither Generic nor OSD.
    ''' </summary>
    Public Enum enuType
        Generic = 1
        OSD = 2
    End Enum

#End Region

End Class

#Region "TaskSequence schema"

''' <summary>
''' Steps holds instances of subclasses of SMS_TaskSequence_Step, because that base class is
''' abstract and cannot be created.
''' </summary>
Public Class SMS_TaskSequence

    Public Property SchemaVersion As String

    Public Property Steps As SMS_TaskSequence_Step()
End Class

Public Class SMS_TaskSequence_Condition
    Public Property Operands As SMS_TaskSequence_ConditionOperand()
End Class

''' <summary>
''' This abstract root lets one Operands array mix operators and expressions, including nested
''' operators.
''' </summary>
Public MustInherit Class SMS_TaskSequence_ConditionOperand
End Class

Public MustInherit Class SMS_TaskSequence_ConditionExpression
    Inherits SMS_TaskSequence_ConditionOperand
End Class

Public Class SMS_TaskSequence_ConditionOperator
    Inherits SMS_TaskSequence_ConditionOperand

    Public Property Operands As SMS_TaskSequence_ConditionOperand()

    Public Property OperatorType As String
End Class

Public Class SMS_TaskSequence_OSConditionGroup
    Inherits SMS_TaskSequence_ConditionOperator

    ''' <summary>
    ''' Overloads hides the base Operands by name and keeps separate storage. Code that holds
    ''' this object as SMS_TaskSequence_ConditionOperator sees the base array, not this one.
    ''' </summary>
    Public Overloads Property Operands As SMS_TaskSequence_OSExpressionGroup()

End Class

Public Class SMS_TaskSequence_OSExpressionGroup
    Inherits SMS_TaskSequence_ConditionOperator

    Public Property Name As String

    ''' <summary>
    ''' This hides the base Operands in the same way, so the two arrays are set independently.
    ''' </summary>
    Public Overloads Property Operands As SMS_TaskSequence_WMIConditionExpression()

    Public Property PlatformArchKey As String

    Public Property PlatformMaxVerKey As String

    Public Property PlatformMinVerKey As String

    Public Property PlatformTypeKey As String
End Class

Public Class SMS_TaskSequence_Reference

    Public Property Package As String
    Public Property Program As String
End Class

Public Class SMS_TaskSequence_RegistryConditionExpression
    Inherits SMS_TaskSequence_ConditionExpression

    Public Property Data As String

    Public Property KeyPath As String

    Public Property [Operator] As String

    Public Property Type As String

    ''' <summary>
    ''' StringLength only applies when the object is checked through DataAnnotations validation.
    ''' Plain assignment is not limited.
    ''' </summary>
    <StringLength(250)> _
    Public Property Value As String
End Class

''' <summary>
''' This class is abstract; each concrete step type derives from it and inherits these common
''' fields.
''' </summary>
Public MustInherit Class SMS_TaskSequence_Step

    ''' <summary>Gets or sets the Condition.</summary>
    Public Property Condition As SMS_TaskSequence_Condition

    ''' <summary>Gets or sets the Continue on error flag.</summary>
    Public Property ContinueOnError As Boolean

    ''' <summary>Gets or sets the version Description.</summary>
    <StringLength(255)> _
    Public Property Description As String

    ''' <summary>Gets or sets the Enabled status</summary>
    Public Property Enabled As Boolean

    ''' <summary>Gets or sets the Step Name.</summary>
    Public Property Name As String

End Class

Public Class SMS_TaskSequence_WMIConditionExpression
    Inherits SMS_TaskSequence_ConditionExpression

    ''' <summary>Gets or sets the Namespace.</summary>
    Public Property [Namespace] As String

    ''' <summary>Gets or sets the Query.</summary>
    Public Property Query As String
End Class
#End Region
