''' <summary>
''' Result class for SMS_PackageBaseClass.CheckDuplicateSourceName
''' </summary>
''' <remarks></remarks>
Public Class SMS_CheckDuplicateSourceNameResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' Indicates if a package already uses the given source name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsDuplicated() As Boolean

    ''' <summary>
    ''' Name of the duplicated package
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DupPkgName() As String

    ''' <summary>
    ''' ID of the duplicated package
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DupPkgID() As String

    ''' <summary>
    ''' Type of the duplicated package
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DupPkgType() As SMS_PackageBaseClass.enuPackageType
#End Region
End Class
