''' <summary>
''' Exposes monitoring events as a queryable set. Each constructor forwards to the matching base
''' constructor, which decides whether context is set.
''' </summary>
Public Class MonitoringEventRepository
    Inherits BaseRepository

    Public Sub New()
        ' Nothing to do automatically inherits base classes default constructor
    End Sub

    Sub New(ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

    Sub New(MDTMonitoringContext As MDTMonitoringContext)
        MyBase.New(MDTMonitoringContext)
    End Sub

    Public Function [Get]() As IQueryable(Of MonitoringEvent)
        logger.Debug("Get MonitoringEvents")
        ' Returns the context's set unexecuted, so a caller's filters become part of the query.
        Return context.MonitoringEvents


    End Function
End Class
