Imports SelraVik.WMI

Public Class SMS_ComponentSummarizerRepository
    Inherits SMS_BaseRepository(Of SMS_ComponentSummarizer)

    Sub New(ConnectionManager As ConnectionManager)
        ' No search properties are assigned for this class.
        MyBase.New(ConnectionManager)
    End Sub

#Region "Methods"

    ''' <summary>
    ''' Deletes all component status data held by this status summarizer. This method clears all the data from sms_componentsummarizer.
    ''' </summary>
    ''' <returns>The ReturnValue property of the output parameters is one if the operation was successful. Otherwise it is zero.</returns>
    Public Function DeleteStatistics() As SMS_BaseResult

        _Logger.Debug("Called DeleteStatistics.")

        'Default return value
        Dim Result As New SMS_BaseResult
        ' -1 stays in place when the provider raises a ManagementException; any other
        ' exception is rethrown instead of returned.
        Result.ReturnValue = -1

        Try
            'Execute the method
            Dim WMIResult As Management.ManagementBaseObject = ExecuteMethod("DeleteStatistics", Nothing)

            ' Takes the provider's own return value, so a normal call replaces the -1 default.
            Result.ReturnValue = WMIResult.Properties("ReturnValue").Value

        Catch ex As Management.ManagementException
            Result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on DeleteStatistics: {0}", Result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on DeleteStatistics: " & ex.Message, ex)
            Throw

        End Try

        Return Result

    End Function

#End Region

End Class
