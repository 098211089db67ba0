''' <summary>
''' Result class for SMS_Schedule.WriteToString
''' </summary>
''' <remarks></remarks>
Public Class SMS_WriteToStringResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' String data
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StringData() As String
#End Region
End Class
