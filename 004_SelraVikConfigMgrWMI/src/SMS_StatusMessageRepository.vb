' Wraps the ConfigMgr status message WMI methods for deleting and raising status messages. Each
' call builds a name-to-value parameter dictionary, hands it to the inherited ExecuteMethod, and
' converts the returned object into an SMS_BaseResult with UtilityClass.ConvertFromWMI. The three
' public severity methods are thin entry points into the private RaiseStatusMsg, which picks the
' WMI method name from the severity. RaiseRawStatusMsg and the two delete methods call
' ExecuteMethod directly. Each method that calls WMI starts its result at ReturnValue -1, so a
' caught ManagementException returns -1 with the extended status attached. Argument checks throw
' before the Try, and any other exception is logged and rethrown.
Imports System.Management
Imports SelraVik.WMI

''' <summary>
''' Provides data access to SMS_StatusMessage WMI class
''' </summary>
''' <remarks></remarks>
Public Class SMS_StatusMessageRepository
    Inherits SMS_BaseRepository(Of SMS_StatusMessage)

#Region "Constructors"
    ''' <summary>
    ''' Ctor of the SMS_StatusMessageRepository class
    ''' </summary>
    ''' <param name="ConnectionManager"></param>
    ''' <remarks></remarks>
    Public Sub New(ConnectionManager As ConnectionManager)
        ' ExecuteMethod and _Logger, used by every method below, are not declared in this class
        ' and come from the base repository this constructor initialises.
        MyBase.New(ConnectionManager)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Deletes the Status Messages with the given RecordIDs
    ''' </summary>
    ''' <param name="RecordIDs"></param>
    ''' <returns></returns>
    ''' <remarks>Wraps DeleteByID WMI method</remarks>
    Public Function DeleteByID(RecordIDs As Integer()) As SMS_BaseResult
        _Logger.Debug("Called DeleteByID.")

        ' The result keeps -1 unless the WMI call succeeds and its output is converted, because
        ' lRC is only replaced after ExecuteMethod returns.
        Dim lRC As New SMS_BaseResult With {.ReturnValue = -1}

        ' This check sits before the Try, so the ArgumentNullException reaches the caller without
        ' passing through the Catch blocks below. An empty array is not rejected and is sent on as
        ' is.
        If IsNothing(RecordIDs) Then
            _Logger.Error("No RecordIDs supplied.")
            Throw New ArgumentNullException()
        End If

        Try
            Dim lParams As New Dictionary(Of String, Object)
            lParams.Add("RecordIDs", RecordIDs)

            Dim lResult As ManagementBaseObject = ExecuteMethod("DeleteByID", lParams)
            lRC = CType(UtilityClass.ConvertFromWMI(lResult, GetType(SMS_BaseResult)), SMS_BaseResult)

        Catch ex As ManagementException
            ' A ManagementException is not rethrown: the caller gets ReturnValue -1 plus the
            ' converted ErrorInformation, so failures must be detected by checking ReturnValue and
            ' SMS_ExtendedStatus rather than by catching.
            lRC.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
            _Logger.Error("Error on DeleteByID: {0}", lRC.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on DeleteByID: " & ex.Message, ex)
            Throw
        End Try

        ' ReturnValue is read here as the number of messages deleted; for example, passing 5 IDs
        ' with a reported value of 3 logs "Deleted 3 from 5 Status Messages". A value of 0, or -1
        ' after an error, logs nothing.
        If lRC.ReturnValue > 0 Then
            _Logger.Debug("Deleted {0} from {1} Status Messages.", lRC.ReturnValue, RecordIDs.Count())
        End If

        Return lRC
    End Function

    ''' <summary>
    ''' Deletes the Status Messages returned by the given Query
    ''' </summary>
    ''' <param name="Query"></param>
    ''' <returns></returns>
    ''' <remarks>Wraps DeleteByQuery WMI method</remarks>
    Public Function DeleteByQuery(Query As String) As SMS_BaseResult
        _Logger.Debug("Called DeleteByQuery.")

        Dim lRC As New SMS_BaseResult With {.ReturnValue = -1}

        ' Null and empty queries are rejected, but a query of only whitespace passes and is sent
        ' to WMI unchanged.
        If String.IsNullOrEmpty(Query) Then
            _Logger.Error("No Query supplied.")
            Throw New ArgumentNullException()
        End If

        Try
            Dim lParams As New Dictionary(Of String, Object)
            lParams.Add("Query", Query)

            Dim lResult As ManagementBaseObject = ExecuteMethod("DeleteByQuery", lParams)
            lRC = CType(UtilityClass.ConvertFromWMI(lResult, GetType(SMS_BaseResult)), SMS_BaseResult)

        Catch ex As ManagementException
            lRC.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
            _Logger.Error("Error on DeleteByQuery: {0}", lRC.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on DeleteByQuery: " & ex.Message, ex)
            Throw
        End Try

        ' Same count reading as in DeleteByID, but without a total, since the number of messages
        ' the query matches is not known here.
        If lRC.ReturnValue > 0 Then
            _Logger.Debug("Deleted {0} Status Messages.", lRC.ReturnValue)
        End If

        Return lRC
    End Function

    ''' <summary>
    ''' Raises an informational Status Message
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Wraps RaiseInformationalStatusMsg WMI method</remarks>
    Public Function RaiseInformationalStatusMsg(MessageText As String,
                                                MessageType As SMS_StatusMessage.enuMessageType,
                                                Optional Win32Error As Integer = 0,
                                                Optional ProcessID As Integer = 0,
                                                Optional ThreadId As Integer = 0,
                                                Optional Time As DateTime = Nothing,
                                                Optional AttrIDs As Integer() = Nothing,
                                                Optional AttrValues As String() = Nothing,
                                                Optional TopLevelSiteCode As String = "") As SMS_BaseResult
        _Logger.Debug("Called RaiseInformationalStatusMsg.")
        ' Forwards every argument unchanged with the severity fixed. The defaults of 0, Nothing
        ' and "" are how RaiseStatusMsg recognises an argument as not supplied.
        Return RaiseStatusMsg(SMS_StatusMessage.enuSeverity.Informational, MessageText, MessageType, Win32Error, ProcessID, ThreadId, Time, AttrIDs, AttrValues, TopLevelSiteCode)
    End Function

    ''' <summary>
    ''' Raises a warning Status Message
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Wraps RaiseWarningStatusMsg WMI method</remarks>
    Public Function RaiseWarningStatusMsg(MessageText As String,
                                          MessageType As SMS_StatusMessage.enuMessageType,
                                          Optional Win32Error As Integer = 0,
                                          Optional ProcessID As Integer = 0,
                                          Optional ThreadId As Integer = 0,
                                          Optional Time As DateTime = Nothing,
                                          Optional AttrIDs As Integer() = Nothing,
                                          Optional AttrValues As String() = Nothing,
                                          Optional TopLevelSiteCode As String = "") As SMS_BaseResult
        _Logger.Debug("Called RaiseWarningStatusMsg.")
        ' Same forwarding as the informational variant, with Warning severity.
        Return RaiseStatusMsg(SMS_StatusMessage.enuSeverity.Warning, MessageText, MessageType, Win32Error, ProcessID, ThreadId, Time, AttrIDs, AttrValues, TopLevelSiteCode)
    End Function

    ''' <summary>
    ''' Raises an error Status Message
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Wraps RaiseErrorStatusMsg WMI method</remarks>
    Public Function RaiseErrorStatusMsg(MessageText As String,
                                        MessageType As SMS_StatusMessage.enuMessageType,
                                        Optional Win32Error As Integer = 0,
                                        Optional ProcessID As Integer = 0,
                                        Optional ThreadId As Integer = 0,
                                        Optional Time As DateTime = Nothing,
                                        Optional AttrIDs As Integer() = Nothing,
                                        Optional AttrValues As String() = Nothing,
                                        Optional TopLevelSiteCode As String = "") As SMS_BaseResult
        _Logger.Debug("Called RaiseErrorStatusMsg.")
        ' Same forwarding as the informational variant, with Error severity.
        Return RaiseStatusMsg(SMS_StatusMessage.enuSeverity.Error, MessageText, MessageType, Win32Error, ProcessID, ThreadId, Time, AttrIDs, AttrValues, TopLevelSiteCode)
    End Function

    ''' <summary>
    ''' Raises a Status Message of the given Severity
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RaiseStatusMsg(Severity As SMS_StatusMessage.enuSeverity,
                                    MessageText As String,
                                    MessageType As SMS_StatusMessage.enuMessageType,
                                    Optional Win32Error As Integer = 0,
                                    Optional ProcessID As Integer = 0,
                                    Optional ThreadId As Integer = 0,
                                    Optional Time As DateTime = Nothing,
                                    Optional AttrIDs As Integer() = Nothing,
                                    Optional AttrValues As String() = Nothing,
                                    Optional TopLevelSiteCode As String = "") As SMS_BaseResult
        _Logger.Debug("Called RaiseStatusMsg with Severity {0}.", Severity)

        Dim lRC As New SMS_BaseResult With {.ReturnValue = -1}

        ' MessageText is the one required argument; MessageType is always sent, even at its enum
        ' default.
        If String.IsNullOrEmpty(MessageText) Then
            _Logger.Error("No MessageText supplied.")
            Throw New ArgumentNullException()
        End If

        _Logger.Trace("MessageText: {0}", MessageText)

        Try
            Dim lParams As New Dictionary(Of String, Object)
            lParams.Add("MessageText", MessageText)
            lParams.Add("MessageType", MessageType)
            _Logger.Trace("MessageType: {0}.", MessageType)

            ' Win32Error, ProcessID and ThreadId are only added when positive, so zero or a
            ' negative value leaves the parameter out of the call entirely.
            If Win32Error > 0 Then
                lParams.Add("Win32Error", Win32Error)
                _Logger.Trace("Win32Error: {0}.", Win32Error)
            End If

            If ProcessID > 0 Then
                lParams.Add("ProcessID", ProcessID)
                _Logger.Trace("ProcessID: {0}.", ProcessID)
            End If

            If ThreadId > 0 Then
                lParams.Add("ThreadId", ThreadId)
                _Logger.Trace("ThreadId: {0}.", ThreadId)
            End If

            ' For a DateTime, Nothing is DateTime.MinValue, so the default leaves Time out, and
            ' passing MinValue explicitly has the same effect.
            If Time <> Nothing Then
                lParams.Add("Time", Time)
                _Logger.Trace("Time: {0}.", Time.ToString())
            End If

            ' AttrIDs and AttrValues are added independently and their lengths are never compared
            ' here. Either one may be sent alone, and arrays of different lengths are passed on as
            ' they are.
            If Not IsNothing(AttrIDs) Then
                lParams.Add("AttrIDs", AttrIDs)
            End If

            If Not IsNothing(AttrValues) Then
                lParams.Add("AttrValues", AttrValues)
            End If

            ' Pairs are traced only when both arrays exist and have the same length, which keeps
            ' the index within range. For example, {1, 2} with {"a", "b"} gives two trace lines;
            ' mismatched lengths skip the tracing but not the call.
            If _Logger.IsTraceEnabled AndAlso Not IsNothing(AttrIDs) AndAlso Not IsNothing(AttrValues) AndAlso AttrIDs.Count() = AttrValues.Count() Then
                For i As Integer = 0 To AttrIDs.Count() - 1
                    _Logger.Trace("AttrID: {0} - AttrValue: {1}.", AttrIDs(i), AttrValues(i))
                Next
            End If

            If Not String.IsNullOrEmpty(TopLevelSiteCode) Then
                lParams.Add("TopLevelSiteCode", TopLevelSiteCode)
                _Logger.Trace("TopLevelSiteCode: {0}.", TopLevelSiteCode)
            End If

            Dim lMethodName As String = ""

            ' Maps each severity to the WMI method of matching name; for example, a call from
            ' RaiseWarningStatusMsg with Win32Error 5 sends MessageText, MessageType and
            ' Win32Error to "RaiseWarningStatusMsg".
            Select Case Severity
                Case SMS_StatusMessage.enuSeverity.Informational
                    lMethodName = "RaiseInformationalStatusMsg"
                Case SMS_StatusMessage.enuSeverity.Warning
                    lMethodName = "RaiseWarningStatusMsg"
                Case SMS_StatusMessage.enuSeverity.Error
                    lMethodName = "RaiseErrorStatusMsg"
            End Select

            ' A severity not covered by the cases above leaves the name empty. No WMI call is
            ' made, no exception is thrown, and the result returns with -1 and no extended status.
            If Not String.IsNullOrEmpty(lMethodName) Then
                Dim lResult As ManagementBaseObject = ExecuteMethod(lMethodName, lParams)
                lRC = CType(UtilityClass.ConvertFromWMI(lResult, GetType(SMS_BaseResult)), SMS_BaseResult)
            Else
                _Logger.Error("Error while detecting severity. Skipping further processing.")
            End If

        Catch ex As ManagementException
            lRC.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
            _Logger.Error("Error on RaiseStatusMsg: {0}", lRC.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on RaiseStatusMsg: " & ex.Message, ex)
            Throw
        End Try

        ' Logged on every path that reaches here, including the swallowed ManagementException and
        ' the skipped severity, where the value is still -1.
        _Logger.Debug("ReturnValue: " & lRC.ReturnValue)

        Return lRC
    End Function

    ''' <summary>
    ''' Raises a raw Status Message
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Wraps RaiseRawStatusMsg WMI method</remarks>
    Public Function RaiseRawStatusMsg(ModuleName As String,
                                      MessageType As SMS_StatusMessage.enuMessageType,
                                      MessageID As Integer,
                                      Optional Win32Error As Integer = 0,
                                      Optional ProcessID As Integer = 0,
                                      Optional ThreadId As Integer = 0,
                                      Optional Time As DateTime = Nothing,
                                      Optional AttrIDs As Integer() = Nothing,
                                      Optional AttrValues As String() = Nothing,
                                      Optional TopLevelSiteCode As String = "") As SMS_BaseResult
        _Logger.Debug("Called RaiseRawStatusMsg for ModuleName {0} with MessageID {1}.", ModuleName, MessageID)

        Dim lRC As New SMS_BaseResult With {.ReturnValue = -1}

        ' Unlike RaiseStatusMsg, this exception names the parameter. MessageID is not validated
        ' and is always sent, even when it is 0.
        If String.IsNullOrEmpty(ModuleName) Then
            _Logger.Error("No ModuleName supplied.")
            Throw New ArgumentNullException("ModuleName")
        End If

        _Logger.Trace("ModuleName: {0}", ModuleName)

        Try
            Dim lParams As New Dictionary(Of String, Object)
            lParams.Add("ModuleName", ModuleName)
            lParams.Add("MessageType", MessageType)
            _Logger.Trace("MessageType: {0}.", MessageType)
            lParams.Add("MessageID", MessageID)

            ' Optional arguments follow the same rules as in RaiseStatusMsg: non-positive numbers,
            ' MinValue times, null arrays and an empty site code are left out.
            If Win32Error > 0 Then
                lParams.Add("Win32Error", Win32Error)
                _Logger.Trace("Win32Error: {0}.", Win32Error)
            End If

            If ProcessID > 0 Then
                lParams.Add("ProcessID", ProcessID)
                _Logger.Trace("ProcessID: {0}.", ProcessID)
            End If

            If ThreadId > 0 Then
                lParams.Add("ThreadId", ThreadId)
                _Logger.Trace("ThreadId: {0}.", ThreadId)
            End If

            If Time <> Nothing Then
                lParams.Add("Time", Time)
                _Logger.Trace("Time: {0}.", Time.ToString())
            End If

            If Not IsNothing(AttrIDs) Then
                lParams.Add("AttrIDs", AttrIDs)
            End If

            If Not IsNothing(AttrValues) Then
                lParams.Add("AttrValues", AttrValues)
            End If

            If _Logger.IsTraceEnabled AndAlso Not IsNothing(AttrIDs) AndAlso Not IsNothing(AttrValues) AndAlso AttrIDs.Count() = AttrValues.Count() Then
                For i As Integer = 0 To AttrIDs.Count() - 1
                    _Logger.Trace("AttrID: {0} - AttrValue: {1}.", AttrIDs(i), AttrValues(i))
                Next
            End If

            If Not String.IsNullOrEmpty(TopLevelSiteCode) Then
                lParams.Add("TopLevelSiteCode", TopLevelSiteCode)
                _Logger.Trace("TopLevelSiteCode: {0}.", TopLevelSiteCode)
            End If

            ' Uses a fixed WMI method name, so no severity lookup is involved and this call is
            ' always attempted once validation passes.
            Dim lResult As ManagementBaseObject = ExecuteMethod("RaiseRawStatusMsg", lParams)
            lRC = CType(UtilityClass.ConvertFromWMI(lResult, GetType(SMS_BaseResult)), SMS_BaseResult)

        Catch ex As ManagementException
            lRC.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
            _Logger.Error("Error on RaiseRawStatusMsg: {0}", lRC.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on RaiseRawStatusMsg: " & ex.Message, ex)
            Throw
        End Try

        _Logger.Debug("ReturnValue: " & lRC.ReturnValue)

        Return lRC
    End Function
#End Region

End Class
