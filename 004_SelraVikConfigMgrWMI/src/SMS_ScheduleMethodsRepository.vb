' Converts between schedule strings and SMS_ScheduleToken objects by invoking ReadFromString and
' WriteToString on the SMS_ScheduleMethods WMI class. It does this through a ConnectionManager it
' holds itself, not through the base repository. Output parameters are mapped into result objects
' by UtilityClass. No exception is caught here, so WMI errors reach the caller.
Imports SelraVik.WMI

Public Class SMS_ScheduleMethodsRepository
    ''' <summary>
    ''' This field is required: the constructor rejects Nothing, and both methods use it for their
    ''' ExecuteMethod call.
    ''' </summary>
    Private _ConnectionManager As ConnectionManager

    Public Sub New(connectionManager As ConnectionManager)
        If connectionManager Is Nothing Then
            Throw New ArgumentNullException("ConnectionManager")
        End If

        _ConnectionManager = connectionManager
    End Sub

    ''' <summary>
    ''' Translates a Configuration Manager schedule token embedded in a string to a ScheduleToken object.
    ''' </summary>
    ''' <param name="StringData">The token as a string</param>
    ''' <returns>The Schedule Token object</returns>
    Public Function ReadFromString(StringData As String) As SMS_ReadFromStringResult
        If String.IsNullOrEmpty(StringData) Then
            Throw New ArgumentNullException("StringData")
        End If

        Dim params As New Dictionary(Of String, Object)
        params.Add("StringData", StringData)
        Dim outParams As Management.ManagementBaseObject = _ConnectionManager.ExecuteMethod("SMS_ScheduleMethods", "ReadFromString", params, "")
        Return CType(UtilityClass.ConvertFromWMI(outParams, GetType(SMS_ReadFromStringResult)), SMS_ReadFromStringResult)

    End Function

    Public Function WriteToString(TokenData As SMS_ScheduleToken()) As SMS_WriteToStringResult
        ' Only Nothing is rejected; an empty array is sent as an empty TokenData.
        If TokenData Is Nothing Then
            Throw New ArgumentNullException("TokenData")
        End If

        Dim params As New Dictionary(Of String, Object)
        Dim outParams As Management.ManagementBaseObject
        Dim tokenObjects As New ArrayList

        For Each Token As SMS_ScheduleToken In TokenData
            ' The WMI class is chosen by the token's runtime type name, so each token becomes an
            ' instance of the class named like its own type. The filled instances are collected
            ' into one array for TokenData.
            Dim instance As Management.ManagementClass = _ConnectionManager.GetClassObject(Token.GetType.Name)
            UtilityClass.ConvertObjectToWMIObject(Token, instance)
            tokenObjects.Add(instance)
        Next

        params.Add("TokenData", tokenObjects.ToArray)
        outParams = _ConnectionManager.ExecuteMethod("SMS_ScheduleMethods", "WriteToString", params, "")
        Return CType(UtilityClass.ConvertFromWMI(outParams, GetType(SMS_WriteToStringResult)), SMS_WriteToStringResult)

    End Function

End Class
