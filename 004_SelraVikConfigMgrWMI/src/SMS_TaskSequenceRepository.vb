' Loads a task sequence from its XML form through the SMS_TaskSequence LoadFromXml WMI method and
' returns it inside an SMS_LoadFromXMLResult. The class does not derive from the base repository,
' so it keeps its own connection manager and logger and names the WMI class explicitly in the
' call.
Imports NLog
Imports SelraVik.WMI
Imports System.Management

''' <summary>
''' Repository class for SMS_TaskSequence wmi class
''' </summary>
''' <remarks></remarks>
Public Class SMS_TaskSequenceRepository
    Private _ConnectionManager As ConnectionManager

    Protected _Logger As Nlog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Sub New(Connectionmanager As ConnectionManager)
        _ConnectionManager = Connectionmanager
    End Sub

    ''' <summary>
    ''' Loads an XML-encoded TaskSequence
    ''' </summary>
    ''' <param name="XML"></param>
    ''' <returns></returns>
    ''' <remarks>Wraps LoadFromXML WMI method</remarks>
    Public Function LoadFromXml(XML As String) As SMS_LoadFromXMLResult
        _Logger.Debug("Called LoadFromXml.")

        Dim lRC As New SMS_LoadFromXMLResult

        ' Stays -1 if a ManagementException is caught; it is set to 0 only after the returned task
        ' sequence has been converted.
        lRC.ReturnValue = -1

        If String.IsNullOrEmpty(XML) Then
            _Logger.Error("No XML supplied.")
            Throw New ArgumentNullException("XML")
        End If

        Try
            _Logger.Trace("XML to load: " & XML)

            Dim lParams As New Dictionary(Of String, Object)
            lParams.Add("XML", XML)

            Dim lResult As System.Management.ManagementBaseObject = _ConnectionManager.ExecuteMethod("SMS_TaskSequence",
                                                                                                     "LoadFromXml",
                                                                                                     lParams,
                                                                                                     "")
            ' Only the "TaskSequence" output property is converted, not the whole result object,
            ' so ReturnValue is never filled from WMI and is set by hand on the next line.
            lRC.SMS_TaskSequence = CType(UtilityClass.ConvertFromWMI(lResult("TaskSequence"), GetType(SMS_TaskSequence)), SMS_TaskSequence)
            lRC.ReturnValue = 0

        Catch ex As ManagementException
            lRC.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
            _Logger.Error("Error on LoadFromXml: {0}", lRC.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on LoadFromXml: " & ex.Message, ex)
            Throw
        End Try

        Return lRC
    End Function

End Class
