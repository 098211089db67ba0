''' <summary>
''' Result class for SMS_BaseClientOperation Num methods.
''' </summary>
''' <remarks></remarks>
Public Class SMS_GetNumResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' Instance number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Result() As Integer
#End Region
End Class
