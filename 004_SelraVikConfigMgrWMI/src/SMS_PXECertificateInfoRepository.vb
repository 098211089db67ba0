' Wraps the BlockCertificate WMI method for SMS_PXECertificateInfo objects on top of the shared
' base repository. The base repository supplies the logger and ExecuteMethod, and this class sets
' SMSID as its only search property. The method call is made without an instance key: it sends
' SMSID and the Blocked flag as input parameters and maps the output parameters into an
' SMS_BaseResult.
Imports SelraVik.WMI

Public Class SMS_PXECertificateInfoRepository
    Inherits SMS_BaseRepository(Of SMS_PXECertificateInfo)

    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)

        _SearchProperties = "SMSID".Split(",")
    End Sub

    ''' <summary>
    ''' Blocks Certificate
    ''' </summary>
    ''' <param name="SMSID">SMS ID</param>
    ''' <param name="Blocked">Block by default</param>
    ''' <returns>SMS_BaseResult result</returns>
    Public Function BlockCertificate(SMSID As String, Optional Blocked As Boolean = True) As SMS_BaseResult
        _Logger.Debug("Called BlockCertificate for Certificate {0}.", SMSID)

        ' This object keeps ReturnValue -1 only when the WMI call raises a ManagementException,
        ' because the converted output replaces it only on success. That exception is not
        ' rethrown; its ErrorInformation is attached as SMS_ExtendedStatus. Any other exception is
        ' logged and rethrown.
        Dim result As New SMS_BaseResult With {.ReturnValue = -1}

        With result

            If String.IsNullOrEmpty(SMSID) Then
                _Logger.Error("No SMSID supplied.")
                Throw New ArgumentNullException("SMSID")
            End If

            Try
                Dim params As New Dictionary(Of String, Object)
                params.Add("SMSID", SMSID)
                params.Add("Blocked", Blocked)
                Dim outParams As Management.ManagementBaseObject = ExecuteMethod("BlockCertificate", params)
                result = CType(UtilityClass.ConvertFromWMI(outParams, GetType(SMS_BaseResult)), SMS_BaseResult)
            Catch ex As Management.ManagementException
                .SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
                _Logger.Error("Error on BlockCertificate : {0}", .SMS_ExtendedStatus.Description)
            Catch ex As Exception
                _Logger.ErrorException("Exception on BlockCertificate: " & ex.Message, ex)
                Throw
            End Try
        End With
        Return result

    End Function

End Class
