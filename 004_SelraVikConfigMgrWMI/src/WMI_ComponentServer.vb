Imports System.ComponentModel.DataAnnotations

Public Class SMS_StatusMessage
    Inherits SMS_BaseClass

#Region "Public Properties"

    ''' <summary>Gets or sets the Sender Name.</summary>
    Public Property Component As String

    ''' <summary>Gets or sets the Reporting System.</summary>
    Public Property MachineName As String

    ''' <summary>Gets or sets the Status Message ID.</summary>
    <RangeAttribute(0, 65535)>
    Public Property MessageID As Integer

    ''' <summary>Gets or sets the type of Status Message.</summary>
    Public Property MessageType As enuMessageType

    ''' <summary>Gets or sets the reporting Module Name.</summary>    
    Public Property ModuleName As String
    Public Property Perclient As enuPerClient
    Public Property ProcessID As Integer

    ''' <summary>
    ''' RecordID is the only key property.
    ''' </summary>
    <KeyAttribute()>
    Public Property RecordID As Integer
    Public Property ReportFunction As enuReportFunction
    Public Property Severity As enuSeverity

    ''' <summary>Gets or sets the reporting Sitecode.</summary>
    Public Property SiteCode As String
    Public Property SuccessfulTransaction As enuTransactionStatus

    ''' <summary>Gets or sets the reporting ThreadID.</summary>
    Public Property ThreadID As Integer

    ''' <summary>Gets or sets the reported time.</summary>
    Public Property Time As DateTime
    Public Property TopLevelSiteCode As String
    Public Property Transaction As enuTransaction
    Public Property Win32Error As Integer

#End Region

#Region "Enums"

    ''' <summary>
    ''' These enums use separate bit ranges: message type 0x100 to 0x400, report function 0x10
    ''' to 0x50, per-client 0x2, transaction 0x4, success 0x8, and severity in the top two bits.
    ''' </summary>
    Enum enuMessageType
        None = &H0
        Milestone = &H100
        Detail = &H200
        Audit = &H300
        NTEvent = &H400
    End Enum

    Enum enuPerClient
        ''' <summary>
        ''' The names are bracketed because false and true are keywords.
        ''' </summary>
        [false] = &H0
        [true] = &H2
    End Enum

    ''' <summary>
    ''' Values step by 0x10, so they use bits 4 to 6 and leave the low four bits to the other
    ''' flags.
    ''' </summary>
    Enum enuReportFunction
        Report = &H0
        BeginTransaction = &H10
        CommitSuccessfulTransaction = &H20
        CommitFailedTransaction = &H30
        RollbackTransaction = &H40
        ReportEX = &H50
    End Enum

    ''' <summary>
    ''' The enum is UInteger because 0x80000000 and 0xC0000000 exceed Integer's range, and the
    ''' UI suffix keeps those literals unsigned.
    ''' </summary>
    Enum enuSeverity As UInteger
        Informational = &H40000000
        Warning = &H80000000UI
        [Error] = &HC0000000UI
    End Enum

    Enum enuTransaction
        [False] = &H0
        [True] = &H4
    End Enum

    Enum enuTransactionStatus
        Failed = &H0
        Successfull = &H8
    End Enum


#End Region
End Class

''' <summary>
''' This class reuses the enums nested in SMS_StatusMessage, so changing them changes both
''' classes.
''' </summary>
Public Class SMS_StatMsg
    Inherits SMS_BaseClass

#Region "Public Properties"

    ''' <summary>Gets or sets the Sender Name.</summary>
    Public Property Component As String

    ''' <summary>Gets or sets the Reporting System.</summary>
    Public Property MachineName As String

    ''' <summary>Gets or sets the Status Message ID.</summary>
    <RangeAttribute(0, 65535)>
    Public Property MessageID As Integer

    ''' <summary>Gets or sets the type of Status Message.</summary>
    Public Property MessageType As SMS_StatusMessage.enuMessageType

    ''' <summary>Gets or sets the reporting Module Name.</summary>    
    Public Property ModuleName As String
    Public Property Perclient As SMS_StatusMessage.enuPerClient
    Public Property ProcessID As Integer

    <KeyAttribute()>
    Public Property RecordID As Integer
    Public Property ReportFunction As SMS_StatusMessage.enuReportFunction
    Public Property Severity As SMS_StatusMessage.enuSeverity

    ''' <summary>Gets or sets the reporting Sitecode.</summary>
    Public Property SiteCode As String
    Public Property SuccessfulTransaction As SMS_StatusMessage.enuTransactionStatus

    ''' <summary>Gets or sets the reporting ThreadID.</summary>
    Public Property ThreadID As Integer

    ''' <summary>Gets or sets the reported time.</summary>
    Public Property Time As DateTime
    Public Property TopLevelSiteCode As String
    Public Property Transaction As SMS_StatusMessage.enuTransaction
    Public Property Win32Error As Integer
#End Region

End Class
