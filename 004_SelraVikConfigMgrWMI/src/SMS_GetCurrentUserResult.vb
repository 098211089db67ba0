''' <summary>
''' Result class for SMS_ConnectionManager.GetCurrentUser
''' </summary>
''' <remarks></remarks>
Public Class SMS_GetCurrentUserResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' The UserName
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UserName() As String
#End Region
End Class
