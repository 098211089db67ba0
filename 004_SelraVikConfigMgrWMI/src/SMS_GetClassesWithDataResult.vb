''' <summary>
''' Result class for SMS_BaseClientOperation.GetClassesWithData
''' </summary>
''' <remarks></remarks>
Public Class SMS_GetClassesWithDataResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' List of Instance classnames
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ClassNames() As String()
#End Region
End Class
