''' <summary>
''' Result class for SMS_ConnectionManager.GetSiteID
''' </summary>
''' <remarks></remarks>
Public Class SMS_GetSiteIDResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' SiteID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SiteID() As String
#End Region
End Class
