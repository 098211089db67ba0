' Describes a day's site-control schedule as arrays of backup flags and hour-usage levels.
Imports System.Management

Public Class SMS_SiteControlDaySchedule

    Public Enum enuHourUsage
        ''' <summary>
        ''' ALL_PRIORITY is 1, so the rest follow as 2, 3 and 4. An unset entry is 0 and matches
        ''' none.
        ''' </summary>
        ALL_PRIORITY = 1
        ALL_BUT_LOW
        HIGH_ONLY
        CLOSED
    End Enum

    Public Property Backup As Boolean()
    Public Property HourUsage As enuHourUsage()
    Public Property update As Boolean

End Class
