' Describes an address site-control item that adds ordering, rate-limit schedules, a usage
' schedule and embedded properties to SMS_SiteControlItem's keys.
Imports System.Management
Imports SelraVik.WMI

Public Class SMS_SCI_Address
    Inherits SMS_SiteControlItem

    Public Property AddressType As String
    Public Property DesSiteCode As String
    ''' <summary>
    ''' Brackets are needed because Order is a Visual Basic keyword.
    ''' </summary>
    Public Property [Order] As Int32
    Public Property PropLists As SMS_EmbeddedPropertyList()
    Public Property Props As SMS_EmbeddedProperty()
    Public Property RateLimitingSchedule As Int32()
    Public Property UnlimitedRateForAll As Boolean
    ''' <summary>
    ''' Created with the object, so it is not Nothing unless replaced.
    ''' </summary>
    Public Property UsageSchedule As New SMS_SiteControlDaySchedule

End Class
