' Schedule token adding nothing beyond SMS_ScheduleToken's start and durations.
Imports SelraVik.WMI
Imports System.Management

Public Class SMS_ST_NonRecurring
    Inherits SMS_ScheduleToken

End Class
