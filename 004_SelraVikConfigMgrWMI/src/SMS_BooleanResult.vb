''' <summary>
''' Result class for Boolean valued WMI methods
''' </summary>
''' <remarks></remarks>
Public Class SMS_BooleanResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' Boolean ReturnValue
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Property ReturnValue() As Boolean
#End Region
End Class
