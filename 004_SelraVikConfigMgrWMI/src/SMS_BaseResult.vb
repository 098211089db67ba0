''' <summary>
''' Base result class
''' </summary>
''' <remarks></remarks>
Public Class SMS_BaseResult
    Inherits SMS_BaseClass

#Region "Properties"
    ''' <summary>
    ''' Returnvalue as defined by WMI methods
    ''' </summary>
    ''' <remarks> 0 = Success, 1 = Error</remarks>
    Public Overridable Property ReturnValue() As Integer

    ''' <summary>
    ''' Extended ConfigMgr status information
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SMS_ExtendedStatus() As SMS_ExtendedStatus
#End Region
End Class
