''' <summary>
''' Result class for SMS_DPContentRepository.GetClientInfo
''' </summary>
''' <remarks></remarks>
Public Class SMS_GetClientInfoResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' Currently published client version. 
    ''' This is the version number that all clients should change to.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PublishedClientVersion As String

    ''' <summary>
    ''' Available client version.
    ''' The highest version number that is published to any DP.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AvailableClientVersion As String
#End Region
End Class
