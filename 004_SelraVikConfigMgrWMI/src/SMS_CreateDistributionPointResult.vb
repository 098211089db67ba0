''' <summary>
''' Result class for SMS_DPContentRepository.CreateDistributionPoint
''' </summary>
''' <remarks></remarks>
Public Class SMS_CreateDistributionPointResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' New SMS_DistributionPoint instance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SMS_DistributionPoint As SMS_DistributionPoint
#End Region
End Class
