''' <summary>
''' One monitoring event row, identified only by its integer ID key.
''' </summary>
Public Class MonitoringEvent
    Public Property ID As Integer
End Class
