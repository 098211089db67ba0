' A SignalR hub that relays text to every connected client's addMessage callback; connected
' returns the caller's connection id, and Send appends the sender's connection id to each message.
Imports SignalR.Hubs


Public Class Chat
    Inherits Hub

    Function connected() As String
        Dim serialNumber As Object = Caller.SerialNumber
        Dim uuid As Object = Caller.UUID
        Dim macAddress As Object = Caller.MacAddress

        Return Me.Context.ConnectionId

    End Function

    Sub sendSetting(ByVal Setting As String, ByVal Value As String)
        Clients.addMessage(Setting & ": " & Value)
    End Sub

    Sub Send(ByVal message As String)
        Clients.addMessage(message & " - send from " & Me.Context.ConnectionId.ToString())
    End Sub

End Class
