''' <summary>
''' Result class for SMS_ConnectionManager.GetProviderVersion mehtod.
''' </summary>
''' <remarks></remarks>
Public Class SMS_GetProviderVersionResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' The product version
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property VersionString() As String
#End Region
End Class
