' Repository for SMS_Advertisement that sets its search properties and calls the provider's
' GetAdvertisements method for one resource, converting either the output or the error status into
' SMS_GetAdvertisementsResult.
Imports System.Management
Imports SelraVik.WMI
Public Class SMS_AdvertisementRepository
    Inherits SMS_BaseRepository(Of SMS_Advertisement)

    Public Sub New(ByVal ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)

        With Me
            ' Six property names split from one string, e.g. AdvertisementID and ProgramName.
            ._SearchProperties = "AdvertisementID,AdvertisementName,CollectionID,Comment,PackageID,ProgramName".Split(","c)
        End With
    End Sub

    Public Function GetAdvertisements(ByVal ResourceID As Integer) As SMS_GetAdvertisementsResult
        _Logger.Debug("Called GetAdvertisements for ResourceID {0}.", ResourceID)

        ' ReturnValue -1 remains when a ManagementException is caught; in that case only
        ' SMS_ExtendedStatus is filled from the exception's error information.
        Dim Result As New SMS_GetAdvertisementsResult With {.ReturnValue = -1}

        If String.IsNullOrEmpty(ResourceID) Then
            _Logger.Error("No ResourceID supplied.")
            Throw New ArgumentNullException("ResourceID")
        End If

        Try
            Dim parameters As New Dictionary(Of String, Object)
            parameters.Add("ResourceID", ResourceID)

            Dim inParams As ManagementBaseObject = ExecuteMethod("GetAdvertisements", parameters)
            ' Replaces the -1 placeholder with the converted method output.
            Result = CType(UtilityClass.ConvertFromWMI(inParams, GetType(SMS_GetAdvertisementsResult)), SMS_GetAdvertisementsResult)

        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
            _Logger.Error("Error on GetAdvertisements : {0}", Result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            ' Other exceptions are logged and rethrown, so no result is returned for them.
            _Logger.ErrorException("Exception on GetAdvertisements: " & ex.Message, ex)

            Throw
        End Try
        Return Result

    End Function

End Class
