''' <summary>
''' Result class for SMS_Schedule.ReadFromString
''' </summary>
''' <remarks></remarks>
Public Class SMS_ReadFromStringResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' TokenData
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TokenData() As SMS_ScheduleToken()
#End Region
End Class
