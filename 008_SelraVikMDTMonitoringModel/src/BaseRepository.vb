' Base for repositories. It holds one MDTMonitoringContext, either built from a connection string
' or passed in, and a class logger that derived classes use in their query methods.
Imports NLog

Public Class BaseRepository
    Protected ReadOnly context As MDTMonitoringContext
    Protected logger As Logger = LogManager.GetCurrentClassLogger()

    Public Sub New()

    End Sub

    Sub New(ConnectionString As String)
        Try
            ' With an empty connection string, context stays Nothing and only a warning is logged.
            ' The caller gets no exception.
            If (ConnectionString <> "") Then
                logger.Debug("Creating new ComputerRepositry")
                Me.context = New MDTMonitoringContext(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate ComputerRepository.")
            End If

        Catch ex As Exception
            ' Any exception from building the context is logged at debug level and swallowed,
            ' which leaves context Nothing.
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub

    Sub New(MDTMonitoringContext As MDTMonitoringContext)
        Try
            ' Like the string constructor, a missing context is only logged, not thrown.
            If (MDTMonitoringContext IsNot Nothing) Then
                logger.Debug("Creating new Repository")
                Me.context = MDTMonitoringContext
            Else
                logger.Warn("No context supplied. Cannot instantiate Repository.")
            End If

        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try

    End Sub

End Class
