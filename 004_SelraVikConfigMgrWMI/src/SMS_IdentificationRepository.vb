Imports SelraVik.WMI

Public Class SMS_IdentificationRepository
    Inherits SMS_BaseRepository(Of SMS_Identification)

    Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
        _SearchProperties = "ThisSiteCode,SMSProviderServer,SMSSiteServer".Split(","c)
    End Sub

#Region "Methods"
    ''' <summary>
    '''   The SMS_GetCurrentUser method returns a value that indicates whether the Current User is an SMS administrator.
    ''' </summary>
    ''' <returns>
    '''   The ReturnValue property of the output parameters returns one of the following values, 
    '''   indicating whether the Provider encountered an error in attempting to perform the method.
    '''   0 – The current user is not an SMS administrator.
    '''   1 – The current user is an SMS administrator.
    '''   2147761656 (0x80041038) – WBEM_E_NOT_FOUND: The current user is not defined to the SMS Provider, the login is disabled or deleted.
    ''' </returns>
    ''' <remarks>
    '''   If the current user does not exist, then the Provider shall throw an error with a value of WBEM_E_NOT_FOUND.
    '''   If the current user’s login is disabled, then the Provider shall throw an error with a value of WBEM_E_NOT_FOUND.
    '''   If the current user’s login is deleted, then the Provider shall throw an error with a value of WBEM_E_NOT_FOUND.
    ''' </remarks>
    Public Function GetCurrentUser() As SMS_GetCurrentUserResult

        _Logger.Debug("Called GetCurrentUser.")

        Dim Result As New SMS_GetCurrentUserResult
        ' -1 survives only when the provider raises a ManagementException; a successful call
        ' replaces the whole Result object, including ReturnValue.
        Result.ReturnValue = -1

        Try
            'Execute the method
            Dim WMIResult As Management.ManagementBaseObject = ExecuteMethod("GetCurrentUser", Nothing)
            'Convert from ManagementObject
            Result = UtilityClass.ConvertFromWMI(WMIResult, GetType(SMS_GetCurrentUserResult))

        Catch ex As Management.ManagementException
            ' Here Result is still the default object, so the caller sees -1 together with the
            ' provider's extended status.
            Result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on GetCurrentUser : {0}", Result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on GetCurrentUser: " & ex.Message, ex)
            Throw

        End Try

        Return Result

    End Function

    ''' <summary>
    '''   The SMS_GetProviderVersion method returns the version number of the SMS Provider currently
    '''   connected to the WMI client.The version number of an SMS Provider shall be represented as a 
    '''   String property containing a numeric identifier set as a Standard Decimal Format.
    '''   The version of an SMS Provider consists of a Major number and a Minor number.
    ''' </summary>
    ''' <returns>
    '''   A structure that contains the following values
    '''   a. A ReturnValue property indicating whether the Provider encountered an error when attempting to 
    '''      perform on the operation to get the version of the Provider to which the client is connected. 
    '''      A value of zero specifies no error.
    '''   b. A MajorVer property that specifies the Major version of the SMS Provider to which the client is 
    '''      connected.
    '''   c. A MinorVer property that specifies the Minor version of the SMS Provider to which the client is 
    '''      connected. 
    ''' </returns>
    ''' <remarks>
    '''   If a Provider is unable to determine its version for any reason, it shall throw an exception and
    '''   Return a value of 3.
    ''' </remarks>
    Public Function GetProviderVersion() As SMS_GetProviderVersionResult

        _Logger.Debug("Called GetProviderVersion.")

        Dim Result As New SMS_GetProviderVersionResult
        ' Same pattern as GetCurrentUser: the converted output object replaces Result, so the
        ' version values come only from a successful call.
        Result.ReturnValue = -1

        Try
            'Execute the method
            Dim WMIResult As Management.ManagementBaseObject = ExecuteMethod("GetProviderVersion", Nothing)
            'Convert from ManagementObject
            Result = UtilityClass.ConvertFromWMI(WMIResult, GetType(SMS_GetProviderVersionResult))

        Catch ex As Management.ManagementException
            ' Other exception types are rethrown; only ManagementException is folded into the
            ' result.
            Result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on GetProviderVersion : {0}", Result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on GetProviderVersion: " & ex.Message, ex)
            Throw

        End Try

        Return Result

    End Function

    ''' <summary>
    '''   The GetSiteID method returns a value that indicates whether the Site code is successfully read from CP RIS and stores in SMS_Client WMI Class.
    ''' </summary>
    ''' <returns>
    '''   The ReturnValue property of the output parameters returns one of the following values, 
    '''   indicating whether the Provider encountered an error in attempting to perform the method.
    '''   0 – First one is successful, the second one fails.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function GetSiteID() As SMS_GetSiteIDResult

        _Logger.Debug("Called GetSiteID.")

        Dim Result As New SMS_GetSiteIDResult
        ' -1 marks a call that never produced output; any value the provider returns,
        ' including non-zero ones, arrives through the converted object.
        Result.ReturnValue = -1

        Try
            'Execute the method
            Dim WMIResult As Management.ManagementBaseObject = ExecuteMethod("GetSiteID", Nothing)
            'Convert from ManagementObject
            Result = UtilityClass.ConvertFromWMI(WMIResult, GetType(SMS_GetSiteIDResult))

        Catch ex As Management.ManagementException
            Result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on SMS_GetSiteID : {0}", Result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on GetSiteID: " & ex.Message, ex)
            Throw

        End Try

        Return Result

    End Function

#End Region

End Class
