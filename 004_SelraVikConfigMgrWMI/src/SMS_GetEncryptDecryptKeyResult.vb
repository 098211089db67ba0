''' <summary>
''' Result class for SMS_SiteControlFile.GetEncryptDecryptKey
''' </summary>
''' <remarks></remarks>
Public Class SMS_GetEncryptDecryptKeyResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' Encrypt/Decrypt Key
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Key() As String
#End Region
End Class
