''' <summary>
''' Result class for SMS_DependentProgramRepository.VerifyNoLoops
''' </summary>
''' <remarks></remarks>
Public Class SMS_VerifyNoLoopsResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' Returns True if no loops exist, false otherwise.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Result() As Boolean
#End Region
End Class
