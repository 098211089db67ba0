' Shared enumerations with explicit values; only enuStatus has a zero member, NONE.
#Region "Enums"

Public Enum enuRefreshType
    MANUAL = 1
    PERIODIC = 2
End Enum

Public Enum enuStatus
    [NONE] = 0
    [READY] = 1
    [REFRESHING] = 2
    [SAVING] = 3
    [EVALUATING] = 4
    [AWAITING_REFRESH] = 5
    [DELETING] = 6
    [APPENDING_MEMBER] = 7
    [QUERYING] = 8
End Enum

Public Enum RecurrenceType
    None = 1
    Daily = 2
    Weekly = 3
    MonthlyByWeekday = 4
    MonthlyByDate = 5
End Enum

''' <summary>
''' Sunday is 1 here but 0 in System.DayOfWeek, so casting between them shifts each day by one.
''' </summary>
Public Enum DayOfWeek
    Sunday = 1
    Monday = 2
    Tuesday = 3
    Wednesday = 4
    Thursday = 5
    Friday = 6
    Saturday = 7
End Enum

Public Enum ServiceWindowType
    General = 1
    OSD = 5
End Enum

#End Region
