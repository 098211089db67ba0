' Weekly schedule token adding a weekday and a week interval.
Imports SelraVik.WMI
Imports System.Management

Public Class SMS_ST_RecurWeekly
    Inherits SMS_ScheduleToken

    Public Property Day As DayOfWeek
    Public Property ForNumberOfWeeks As Int32

End Class
