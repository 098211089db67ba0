' Describes the base schedule token: a start time, a GMT flag, and a duration split into days,
' hours and minutes.
Imports SelraVik.WMI

Public Class SMS_ScheduleToken
    Inherits SMS_BaseClass

    Public Property DayDuration As Int32
    Public Property HourDuration As Int32
    Public Property IsGMT As Boolean
    Public Property MinuteDuration As Int32
    Public Property StartTime As DateTime

End Class
