''' <summary>
''' Result class for SMS_BaseClientOperation.GetTotalNum
''' </summary>
''' <remarks></remarks>
Public Class SMS_GetTotalNumResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' Total Instances for ClassName
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Result() As Integer
#End Region
End Class
