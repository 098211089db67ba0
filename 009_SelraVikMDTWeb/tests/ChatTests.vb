Imports System.Threading.Tasks
Imports SelraVik.MDT.Web
Imports SignalR
Imports SignalR.Hubs
Imports Xunit

Public Class ChatTests

    Private Class Recorder
        Implements IConnection
        Public ReadOnly Sent As New List(Of String)
        Public Function Send(signal As String, value As Object) As Task Implements IConnection.Send
            Dim call1 = CType(value, ClientHubInvocation)
            Sent.Add(signal & " " & call1.Hub & "." & call1.Method & "(" & String.Join(",", call1.Args) & ")")
            Return Task.FromResult(0)
        End Function
    End Class

    ''' <summary>Messages go to every client of the hub, tagged with the sender's connection.</summary>
    <Fact>
    Public Sub Chat_ConnectSendAndSendSetting()
        Dim connection As New Recorder
        Dim chat As New Chat With {.Context = New HubCallerContext("c1", Nothing),
            .Caller = New StatefulSignalProxy(connection, "c1", "Chat", New Dictionary(Of String, Object) From {{"SerialNumber", "SN1"}}),
            .Clients = New ClientProxy(connection, "Chat")}

        Assert.Equal("c1", chat.connected())
        chat.Send("hello")
        chat.sendSetting("OSDComputerName", "PC01")
        Assert.Equal({"Chat Chat.addMessage(hello - send from c1)", "Chat Chat.addMessage(OSDComputerName: PC01)"}, connection.Sent)
    End Sub

End Class
