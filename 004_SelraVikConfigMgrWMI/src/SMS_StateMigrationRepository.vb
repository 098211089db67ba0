Imports NLog
Imports System.Management
Imports SelraVik.WMI

''' <summary>
''' Each method takes a source and a restore ResourceID identifying one migration association,
''' and returns ReturnValue -1 when WMI raises a ManagementException.
''' </summary>
Public Class SMS_StateMigrationRepository
    Inherits SMS_BaseRepository(Of SMS_StateMigration)

    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
    End Sub

    ''' <summary>
    ''' The AddAssociation method adds a User State Migration Tool (USMT) association between the computer being restored and the source 
    ''' computer data in the Configuration Manager database.
    ''' </summary>
    ''' <param name="SourceClientResourceID">Source client computer resource identifier (ResourceID).</param>
    ''' <param name="RestoreClientResourceID">Restore client computer resource identifier (ResourceID).</param>
    ''' <param name="UserNames">Array of fully qualified user names (domain\user). Names can use wildcard characters.</param>
    ''' <returns>Returns SMS_Baseresult</returns>
    Function AddAssociation(SourceClientResourceID As Integer, RestoreClientResourceID As Integer, UserNames() As String) As SMS_BaseResult
        _Logger.Debug("Called AddAssociation for SourceID {0} and DestinationID {1}.", SourceClientResourceID, RestoreClientResourceID)

        Dim result As New SMS_BaseResult

        result.ReturnValue = -1

        ' A ResourceID of 0 is rejected as not supplied. Negative values are not rejected
        ' here.
        If IsNothing(SourceClientResourceID) OrElse SourceClientResourceID = 0 Then
            _Logger.Error("No SourceClientID supplied")
            Throw New ArgumentNullException
        End If

        If IsNothing(RestoreClientResourceID) OrElse RestoreClientResourceID = 0 Then
            _Logger.Error("No RestoreClientResourceID supplied")
            Throw New ArgumentNullException
        End If

        Try
            Dim inputParameters As New Dictionary(Of String, Object)
            inputParameters.Add("SourceClientResourceID", SourceClientResourceID)
            inputParameters.Add("RestoreClientResourceID", RestoreClientResourceID)
            ' UserNames is not checked and is passed as given, so wildcard patterns reach WMI
            ' unchanged.
            inputParameters.Add("UserNames", UserNames)

            Dim wmiResults As ManagementBaseObject
            wmiResults = ExecuteMethod("AddAssociation", inputParameters)
            ' Only ReturnValue is read from the output, so the other result fields keep the
            ' values set when the result was created.
            result.ReturnValue = CInt(wmiResults.Properties("ReturnValue").Value)

        Catch mex As ManagementException
            result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(mex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on AddAssociation: {0}", result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on AddAssociation: " & ex.Message, ex)
            Throw
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The DeleteAssociation method removes a User State Migration Tool (USMT) association between the restored computer and the source computer data from the database.
    ''' </summary>
    ''' <param name="SourceClientResourceID">Source client computer resource identifier (ResourceID).</param>
    ''' <param name="RestoreClientResourceID">Restore client computer resource identifier (ResourceID).</param>
    ''' <returns>Returns SMS_BaseResult</returns>
    Function DeleteAssociation(SourceClientResourceID As Integer, RestoreClientResourceID As Integer) As SMS_BaseResult
        _Logger.Debug("Called DeleteAssociation for SourceID {0} and DestinationID {1}.", SourceClientResourceID, RestoreClientResourceID)

        Dim result As New SMS_BaseResult

        result.ReturnValue = -1

        ' The same rules as AddAssociation apply: both IDs must be non-zero before any WMI
        ' call.
        If IsNothing(SourceClientResourceID) OrElse SourceClientResourceID = 0 Then
            _Logger.Error("No SourceClientID supplied")
            Throw New ArgumentNullException
        End If

        If IsNothing(RestoreClientResourceID) OrElse RestoreClientResourceID = 0 Then
            _Logger.Error("No RestoreClientResourceID supplied")
            Throw New ArgumentNullException
        End If

        Try
            Dim inputParameters As New Dictionary(Of String, Object)
            inputParameters.Add("SourceClientResourceID", SourceClientResourceID)
            inputParameters.Add("RestoreClientResourceID", RestoreClientResourceID)

            Dim wmiResults As ManagementBaseObject
            wmiResults = ExecuteMethod("DeleteAssociation", inputParameters)
            ' As in AddAssociation, only ReturnValue is copied from the WMI output.
            result.ReturnValue = CInt(wmiResults.Properties("ReturnValue").Value)

        Catch mex As ManagementException
            result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(mex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on DeleteAssociation: {0}", result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on DeleteAssociation: " & ex.Message, ex)
            Throw
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The GetEncryptDecryptKey method gets the User State Migration Tool (USMT) encryption key from the Configuration Manager database.
    ''' </summary>
    ''' <param name="SourceClientResourceID">Source client computer resource identifier (ResourceID).</param>
    ''' <param name="RestoreClientResourceID">Restore client computer resource identifier (ResourceID).</param>
    ''' <returns>Returns an SMS_GetEncryptDecryptKeyResult object, which saves the USMT encryption key to the pszEncryptDecryptKey parameter. 
    ''' If the value returned by ReturnValue does not indicate success, the EncryptDecryptKey value is expected to be blank. For more information, see WMI Error Codes.</returns>
    Function GetEncryptDecryptKey(SourceClientResourceID As Integer, RestoreClientResourceID As Integer) As SMS_GetEncryptDecryptKeyResult
        _Logger.Debug("Called DeleteAssociation for SourceID {0} and DestinationID {1}.", SourceClientResourceID, RestoreClientResourceID)

        Dim result As New SMS_GetEncryptDecryptKeyResult

        result.ReturnValue = -1

        ' Both IDs must be non-zero, because both form the instance key built below.
        If IsNothing(SourceClientResourceID) OrElse SourceClientResourceID = 0 Then
            _Logger.Error("No SourceClientID supplied")
            Throw New ArgumentNullException
        End If

        If IsNothing(RestoreClientResourceID) OrElse RestoreClientResourceID = 0 Then
            _Logger.Error("No RestoreClientResourceID supplied")
            Throw New ArgumentNullException
        End If

        Try
            Dim id As String
            ' The key names the association instance with restore first, then source. For
            ' example, restore 20 and source 10 give
            ' "RestoreClientResourceID=20,SourceClientResourceID=10".
            id = String.Format("RestoreClientResourceID={0},SourceClientResourceID={1}", RestoreClientResourceID, SourceClientResourceID)
            Dim wmiResults As ManagementBaseObject
            ' No input parameters are sent, because the association is selected by the key
            ' string.
            wmiResults = ExecuteMethod(id, "GetEncryptDecryptKey", Nothing)

            ' The whole result is replaced on success. On a ManagementException the key field
            ' keeps its default, and ReturnValue stays -1.
            result = UtilityClass.ConvertFromWMI(wmiResults, GetType(SMS_GetEncryptDecryptKeyResult))

        Catch mex As ManagementException
            result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(mex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on DeleteAssociation: {0}", result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on DeleteAssociation: " & ex.Message, ex)
            Throw
        End Try

        Return result
    End Function
End Class
