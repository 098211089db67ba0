''' <summary>
''' Certificate record that adds a PXE server name to the inherited certificate fields.
''' </summary>
Public Class SMS_PXECertificateInfo
    Inherits SMS_CertificateInfo

    Public Property PXEServerName As String

End Class
