''' <summary>
''' Result class for SMS_PackageRepository.CreatePackage
''' </summary>
''' <remarks></remarks>
Public Class SMS_CreatePackageResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' New SMS_Package instance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SMS_Package As SMS_Package
#End Region
End Class
