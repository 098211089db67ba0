' Exposes SMS_ResourceMap through the shared base repository and adds two WMI method calls made
' without an instance key. GetClassesWithData sends a resource ID and a history flag and maps the
' output to SMS_GetClassesWithDataResult. Refresh sends no parameters and maps the output to
' SMS_BooleanResult. Both keep their default result and attach the extended status on a
' ManagementException, and rethrow every other exception.
Imports SelraVik.WMI

Public Class SMS_ResourceMapRepository
    Inherits SMS_BaseRepository(Of SMS_ResourceMap)

    Public Sub New(Connectionmanager As ConnectionManager)
        MyBase.New(Connectionmanager)

        _SearchProperties = "ResourceType, DisplayName, ResourceClassName".Split(",")
    End Sub

    ''' <summary>
    ''' Returns the Objects of the given resource
    ''' </summary>
    ''' <param name="ResourceID">The resource Id</param>
    ''' <param name="History">True to include history data, otherwise false</param>
    ''' <returns>The classes containting data for the given resource</returns>
    Public Function GetClassesWithData(ResourceID As Integer, Optional History As Boolean = False) As SMS_GetClassesWithDataResult

        _Logger.Debug("Called GetClassesWithData for Resource {0}.", ResourceID)

        ' ReturnValue -1 survives only a ManagementException; on success the converted output
        ' replaces this object, including its ReturnValue and ClassNames.
        Dim result As New SMS_GetClassesWithDataResult With {.ReturnValue = -1}
        With result
            ' A ResourceID of 0 counts as missing and raises ArgumentNullException before any WMI
            ' call.
            If IsNothing(ResourceID) OrElse ResourceID = 0 Then
                _Logger.Error("No ResourceID supplied. Skipping further processing")
                Throw New ArgumentNullException("ResourceID")
            End If

            Try
                Dim params As New Dictionary(Of String, Object)
                ' The parameter key is spelled ResourceId. History is False unless the caller
                ' passes True.
                params.Add("ResourceId", ResourceID)
                params.Add("History", History)
                Dim outParams As Management.ManagementBaseObject = ExecuteMethod("GetClassesWithData", params)
                result = CType(UtilityClass.ConvertFromWMI(outParams, GetType(SMS_GetClassesWithDataResult)), SMS_GetClassesWithDataResult)
            Catch ex As Management.ManagementException
                .SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
                _Logger.Error("Error on GetClassesWithData: {0}", .SMS_ExtendedStatus.Description)
            Catch ex As Exception
                _Logger.ErrorException("Exception on GetClassesWithData: " & ex.Message, ex)
                Throw
            End Try

            ' ClassNames can be Nothing, for instance when the default result is returned after a
            ' ManagementException, so the count is logged only when the list exists.
            If Not IsNothing(result.ClassNames) Then
                _Logger.Debug("Returning {0} classes", result.ClassNames.Count)
            End If
        End With
        Return result
    End Function

    ''' <summary>
    ''' Refresh ResourceMap if Schedule Process Resources are configured to periodically refresh
    ''' </summary>
    ''' <returns>SMS_BooleanResult</returns>
    Public Function Refresh() As SMS_BooleanResult
        _Logger.Debug("Called Refresh.")

        ' False is kept as the outcome when the Refresh call raises a ManagementException.
        Dim result As New SMS_BooleanResult With {.ReturnValue = False}
        With result

            Try
                Dim outParams As Management.ManagementBaseObject = ExecuteMethod("Refresh", Nothing)
                result = CType(UtilityClass.ConvertFromWMI(outParams, GetType(SMS_BooleanResult)), SMS_BooleanResult)
            Catch ex As Management.ManagementException
                .SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
                _Logger.Error("Error on Refresh: {0}", .SMS_ExtendedStatus.Description)
            Catch ex As Exception
                _Logger.ErrorException("Exception on Refresh: " & ex.Message, ex)
                Throw
            End Try
        End With
        Return result
    End Function

End Class
