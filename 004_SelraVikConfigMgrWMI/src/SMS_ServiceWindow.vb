' Describes a service window by name, type, schedule string, start time and duration. Unlike most
' classes here, it does not inherit SMS_BaseClass. Its defaults give a disabled, non-GMT,
' non-recurring window.
#Region "Imports"

Imports SelraVik.WMI
Imports System.ComponentModel.DataAnnotations
Imports System.Management

#End Region

Public Class SMS_ServiceWindow

    Public Property Description As String
    ''' <summary>
    ''' A new window starts with a Duration of 5 unless it is set.
    ''' </summary>
    Public Property Duration As Int32 = 5
    Public Property IsEnabled As Boolean = False
    Public Property IsGMT As Boolean = False
    Public Property Name As String
    Public Property RecurrenceType As RecurrenceType = RecurrenceType.None
    Public Property ServiceWindowID As String
    ''' <summary>
    ''' Holds the schedule as one string, separate from StartTime and RecurrenceType.
    ''' </summary>
    Public Property ServiceWindowSchedules As String
    Public Property ServiceWindowType As Int32
    Public Property StartTime As DateTime

End Class
