Imports System.Management
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.WMI

''' <summary>
''' Repository for client certificate records. It also blocks and unblocks certificates.
''' </summary>
Public Class SMS_CertificateInfoRepository
    Inherits SMS_BaseRepository(Of SMS_CertificateInfo)

    ''' <summary>
    ''' Creates a new instance of a SMS_CertificateInfoRepository instance.
    ''' </summary>
    ''' <param name="ConnectionManager">SCCM ConnectionManager</param>
    ''' <exception cref="System.ArgumentNullException">Occurs when the supplied parameter 'ConnectionManager' is NULL or Empty</exception>
    Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)

        ' Split gives the single-element array {"SMSID"}, so plain-text Find matches only
        ' SMSID.
        _SearchProperties = "SMSID".Split(","c)
    End Sub

    ''' <summary>
    ''' Updates a certificate as blocked or not.
    ''' </summary>
    ''' <param name="SMSID">String containing the Identifier to search for</param>
    ''' <param name="Blocked">Boolean value containing the requested blocked status</param>
    ''' <returns>The result instance</returns>
    ''' <exception cref="ArgumentNullException">Is thrown if the provided parameter SMSID contains NULL</exception>
    ''' <exception cref="ManagementException">Is thrown if an error occur while getting the instance</exception>
    Public Function BlockCertificate(SMSID As String, Optional Blocked As Boolean = True) As SMS_BaseResult
        _Logger.Debug("Called BlockCertificate for Certificate {0}.", SMSID)

        ' Returned with -1 only when the provider raises a ManagementException.
        Dim result As New SMS_BaseResult With {.ReturnValue = -1}

        If String.IsNullOrEmpty(SMSID) Then
            _Logger.Error("No SMSID supplied.")
            Throw New ArgumentNullException("SMSID")
        End If

        Try
            Dim parameters As New Dictionary(Of String, Object)
            parameters.Add("SMSID", SMSID)
            parameters.Add("Blocked", Blocked)

            ' Calls the class-level method, so the certificate is chosen by the SMSID
            ' parameter and not by an instance path.
            Dim wmiResult = ExecuteMethod("BlockCertificate", parameters)
            result = CType(UtilityClass.ConvertFromWMI(wmiResult, GetType(SMS_BaseResult)), SMS_BaseResult)

        Catch ex As ManagementException
            ' A provider error becomes a result carrying the extended status. Other exceptions
            ' are rethrown.
            result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
            _Logger.Error("Error on BlockCertificate : {0}", result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on BlockCertificate: " & ex.Message, ex)
            Throw
        End Try

        Return result
    End Function

End Class
