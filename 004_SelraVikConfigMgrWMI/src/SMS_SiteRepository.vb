Imports System.Management
Imports NLog
Imports SelraVik.WMI

''' <summary>
''' This class provides all methods defined in Microsofts documentation for the SMS_Site WMI provider
''' </summary>
Public Class SMS_SiteRepository
    Inherits SMS_BaseRepository(Of SMS_Site)

    ''' <summary>
    ''' The connection manager is passed straight to the base repository, and the search
    ''' property names are set once per instance.
    ''' </summary>
    Public Sub New(connectionManager As ConnectionManager)
        MyBase.New(connectionManager)

        ' Splitting on commas gives exactly three names: SiteCode, SiteName and ServerName.
        ' The string has no spaces, so no trimming is needed.
        _SearchProperties = "SiteCode,SiteName,ServerName".Split(",")
    End Sub

    ''' <summary>
    ''' The GetClientInfo method retrieves information about a client. This method is called to clean up clients.
    ''' </summary>
    ''' <returns>Client information</returns>
    Public Function GetClientInfo() As SMS_GetClientInfoResult
        _Logger.Debug("Called GetClientInfo.")

        Dim result As New SMS_GetClientInfoResult

        ' This -1 survives only when a ManagementException is caught, because a successful
        ' call replaces the whole result object with the converted output.
        result.ReturnValue = -1

        Try
            Dim wmiResults As ManagementBaseObject

            ' GetClientInfo takes no input parameters, so no dictionary is built.
            wmiResults = ExecuteMethod("GetClientInfo", Nothing)

            result = UtilityClass.ConvertFromWMI(wmiResults, GetType(SMS_GetClientInfoResult))

        Catch mex As ManagementException
            ' WMI errors are not rethrown. The caller gets ReturnValue -1 and the extended
            ' status, so callers must check the result rather than rely on an exception.
            result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(mex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on GetClientInfo : {0}", result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            ' Any other exception is logged and rethrown. Throw without an argument keeps the
            ' original stack trace.
            _Logger.ErrorException("Exception on GetClientInfo: " & ex.Message, ex)
            Throw
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The ImportMachineEntry method adds a new system client/resource to the Configuration Manager site.
    ''' </summary>
    ''' <param name="Name">The name of the client to be added to the site.</param>
    ''' <param name="MacAddress">The MAC address of the client to be added to the site.</param>
    ''' <param name="UUID">The UUID of the client to be added to the site</param>
    ''' <param name="OverwriteExistingRecord">TRUE (0x01) indicates that, if a record with the same UUID or MAC address already exists in the database, the record is modified with the new information. Otherwise, if a record with the supplied information does not already exist, a new record is created.
    ''' FALSE (0x00) indicates that, if a record that matches the specified MAC Address or UUID exists, the record is not modified with the new information. Otherwise, if a record that matches the specified UUID or MacAddress does not exist, a new record is created.</param>
    Function ImportMachineEntry(Name As String, MacAddress As String, UUID As String, OverwriteExistingRecord As Boolean) As SMS_ImportMachineEntryResult
        ' On a WMI error the returned result keeps ReturnValue -1, with only
        ' SMS_ExtendedStatus filled from the error.
        Dim result As New SMS_ImportMachineEntryResult

        result.ReturnValue = -1

        ' At least one of MacAddress or UUID must be non-empty. Name is not checked, and an
        ' empty MacAddress or UUID is still sent when the other is present.
        If String.IsNullOrEmpty(MacAddress) And String.IsNullOrEmpty(UUID) Then
            _Logger.Error("No MacAddress or UUID supplied. Skipping further processing.")
            Throw New ArgumentNullException
        End If

        Try
            Dim inputParameters As New Dictionary(Of String, Object)
            ' These keys must match the WMI method's parameter names exactly (NetbiosName,
            ' MACAddress, SMBIOSGUID), not the names of this method's arguments.
            inputParameters.Add("NetbiosName", Name)
            inputParameters.Add("MACAddress", MacAddress)
            inputParameters.Add("SMBIOSGUID", UUID)
            inputParameters.Add("OverwriteExistingRecord", OverwriteExistingRecord)

            Dim wmiResults As ManagementBaseObject

            wmiResults = ExecuteMethod("ImportMachineEntry", inputParameters)

            result = UtilityClass.ConvertFromWMI(wmiResults, GetType(SMS_ImportMachineEntryResult))

        Catch mex As ManagementException
            result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(mex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on GetClientInfo : {0}", result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on GetClientInfo: " & ex.Message, ex)
            Throw
        End Try

        ' This only logs and does not change the outcome. It also runs after a caught
        ' ManagementException, when result is still the preset object.
        If result.MachineExists AndAlso Not OverwriteExistingRecord Then
            _Logger.Debug("Specified Machine entry exists already, but can't be overwritten with new information as OverwriteExistingRecord is set to False.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' The IsUsedCert method verifies whether a public security certificate is in use on the Configuration Manager site. 
    ''' When Secure Boot is enabled for boot media, this method is used to verify if a client previously used the certificate. 
    ''' For more information, see About Secure Boot for Boot Media and PXE-Initiated Installations.
    ''' </summary>
    ''' <param name="Certificate">Public part of a certificate in UTF-8 encoding.</param>
    ''' <returns>Returns SMS_BooleanResult result object.</returns>
    Function IsUsedCert(Certificate As String) As SMS_BooleanResult
        _Logger.Debug("Called IsUsedCert for Certificate {0}.", Certificate)

        ' The preset here is 0 rather than the -1 used elsewhere, so a caught
        ' ManagementException returns ReturnValue 0 together with the extended status.
        Dim result As New SMS_BooleanResult

        result.ReturnValue = 0

        ' The check comes after the debug log, so an empty certificate is still logged before
        ' the exception.
        If String.IsNullOrEmpty(Certificate) Then
            _Logger.Error("No Certificate supplied.")
            Throw New ArgumentNullException("Certificate")
        End If

        Try
            Dim inputParameters As New Dictionary(Of String, Object)
            inputParameters.Add("Certificate", Certificate)

            Dim wmiResults As ManagementBaseObject
            wmiResults = ExecuteMethod("IsUsedCert", inputParameters)
            result = UtilityClass.ConvertFromWMI(wmiResults, GetType(SMS_BooleanResult))

        Catch mex As ManagementException
            result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(mex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on IsUsedCert : {0}", result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on IsUsedCert: " & ex.Message, ex)
            Throw
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The SubmitRegistrationRecord method submits a client certificate registration to the Configuration Manager database. 
    ''' The site must already have a corresponding public client certificate on record. 
    ''' The site server uses the public client certificate on record to validate the client private certificate.
    ''' </summary>
    ''' <param name="SMSID">Client identifier of the registration record to approve (for example, GUID:60F83265-C449-48ee-94A1-7ED65FE97927).</param>
    ''' <param name="Certificate">Public part of a certificate in UTF-8 encoding and compressed by using the gzip algorithm. 
    ''' The information compressed in the gzip format contains only the public part of the certificate.</param>
    ''' <param name="CertificatePFX">Certificate in Personal Information Exchange (PFX) file format, encoded in UTF-8 and compressed by using the gzip algorithm. The information compressed in the gzip format contains only the private part of the certificate.</param>
    ''' <param name="Type">Client certificate type.</param>
    ''' <param name="ServerName">ignored by the SubmitRegistrationRecord method.</param>
    ''' <returns>Returns an SMS_BaseResult result object.</returns>
    Function SubmitRegistrationRecord(SMSID As String, Certificate As String, Optional CertificatePFX As String = "", Optional Type As SMS_CertificateInfo.enuType = SMS_CertificateInfo.enuType.BootMedia, Optional ServerName As String = "") As SMS_BaseResult
        ' The preset ReturnValue of -1 is what the caller sees if the WMI call raises a
        ' ManagementException.
        Dim result As New SMS_BaseResult

        result.ReturnValue = -1

        ' SMSID and Certificate are required. CertificatePFX and ServerName default to empty
        ' strings and are passed through unchanged.
        If String.IsNullOrEmpty(SMSID) Then
            _Logger.Error("No SMSID supplied.")
            Throw New ArgumentNullException("SMSID")
        End If

        If String.IsNullOrEmpty(Certificate) Then
            _Logger.Error("No Certificate supplied.")
            Throw New ArgumentNullException("Certificate")
        End If

        Try
            Dim inputParameters As New Dictionary(Of String, Object)
            inputParameters.Add("SMSID", SMSID)
            inputParameters.Add("Certificate", Certificate)
            inputParameters.Add("CertificatePFX", CertificatePFX)
            ' Type defaults to BootMedia when the caller omits it.
            inputParameters.Add("Type", Type)
            inputParameters.Add("ServerName", ServerName)

            Dim wmiResults As ManagementBaseObject
            wmiResults = ExecuteMethod("SubmitRegistrationRecord", inputParameters)
            result = UtilityClass.ConvertFromWMI(wmiResults, GetType(SMS_BaseResult))

        Catch mex As ManagementException
            result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(mex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on IsUsedCert : {0}", result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on IsUsedCert: " & ex.Message, ex)
            Throw
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The VerifyNoLoops method verifies if a specified site can be added to a Configuration Manager hierarchy. 
    ''' Specifically, if the site is added, the VerifyNoLoops method ensures that hierarchy designs are not created in which a child site reports to more than one parent.
    ''' </summary>
    ''' <param name="TargetSiteCode">Target site code of the top-level hierarchy with which you want to verify a hierarchy design.</param>
    ''' <param name="ParentSiteCode">Site code of the parent site.</param>
    ''' <returns>Returns an SMS_VerifyNoLoopsResult result object.</returns>
    Function VerifyNoLoops(TargetSiteCode As String, ParentSiteCode As String) As SMS_VerifyNoLoopsResult
        ' The preset ReturnValue of -1 remains only when the WMI call fails with a
        ' ManagementException.
        Dim result As New SMS_VerifyNoLoopsResult

        result.ReturnValue = -1

        ' Both site codes must be non-empty. They are checked in argument order, so a missing
        ' TargetSiteCode is reported first.
        If String.IsNullOrEmpty(TargetSiteCode) Then
            _Logger.Error("No TargetSiteCode supplied.")
            Throw New ArgumentNullException("TargetSiteCode")
        End If

        If String.IsNullOrEmpty(ParentSiteCode) Then
            _Logger.Error("No ParentSiteCode supplied.")
            Throw New ArgumentNullException("ParentSiteCode")
        End If

        Try
            Dim inputParameters As New Dictionary(Of String, Object)
            inputParameters.Add("TargetSiteCode", TargetSiteCode)
            inputParameters.Add("ParentSiteCode", ParentSiteCode)

            Dim wmiResults As ManagementBaseObject
            wmiResults = ExecuteMethod("VerifyNoLoops", inputParameters)
            result = UtilityClass.ConvertFromWMI(wmiResults, GetType(SMS_VerifyNoLoopsResult))

        Catch mex As ManagementException
            result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(mex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on VerifyNoLoops : {0}", result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on VerifyNoLoops: " & ex.Message, ex)
            Throw
        End Try

        Return result
    End Function

End Class
