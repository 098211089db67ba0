Imports System.Data.Entity

''' <summary>
''' The monitoring database: one set of monitoring events.
''' </summary>
Public Class MDTMonitoringContext
    Inherits DbContext

    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

    Public Property MonitoringEvents As DbSet(Of MonitoringEvent)
End Class
