Imports System.Threading.Tasks
Imports SelraVik.MDT.Web
Imports SignalR
Imports SignalR.Hubs
Imports Xunit

Public Class HubTests

    ''' <summary>Keeps what a hub sends its clients, as "signal Hub.method(args)".</summary>
    Private Class Recorder
        Implements IConnection
        ''' <summary>
        ''' Holds each call's text in the order it was sent; the tests compare the whole list.
        ''' </summary>
        Public ReadOnly Sent As New List(Of String)
        Public Function Send(signal As String, value As Object) As Task Implements IConnection.Send
            ' Each value the hubs send here is cast to ClientHubInvocation. The args are joined
            ' with a bare comma, so two args read "(a,b)" with no space.
            Dim invocation = CType(value, ClientHubInvocation)
            Sent.Add(signal & " " & invocation.Hub & "." & invocation.Method & "(" & String.Join(",", invocation.Args) & ")")
            ' Returns an already finished task, so the hub never waits on the recorder.
            Return Task.FromResult(0)
        End Function
    End Class

    ''' <summary>
    ''' Every hub gets connection id "c1". Caller sends on that id with the given state, and Clients
    ''' sends on the hub's type name. Recorded lines therefore start with "c1" for the caller and
    ''' with the hub name for a broadcast.
    ''' </summary>
    Private Shared Function Connect(Of T As {Hub, New})(connection As Recorder, State As Dictionary(Of String, Object)) As T
        Dim name = GetType(T).Name
        Return New T With {.Context = New HubCallerContext("c1", Nothing), .Caller = New StatefulSignalProxy(connection, "c1", name, State), .Clients = New ClientProxy(connection, name)}
    End Function

    ''' <summary>Messages go to every client of the hub, tagged with the sender's connection.</summary>
    <Fact>
    Public Sub Chat_ConnectSendAndSendSetting()
        Dim connection As New Recorder
        Dim chat = Connect(Of Chat)(connection, New Dictionary(Of String, Object) From {{"SerialNumber", "SN1"}})

        ' connected returns the caller's connection id. Send appends " - send from" and that id,
        ' and sendSetting writes "name: value"; both go to every client of the hub.
        Assert.Equal("c1", chat.connected())
        chat.Send("hello")
        chat.sendSetting("OSDComputerName", "PC01")
        Assert.Equal({"Chat Chat.addMessage(hello - send from c1)", "Chat Chat.addMessage(OSDComputerName: PC01)"}, connection.Sent)
    End Sub

    ''' <summary>
    ''' The MDT configuration page creates a database from nothing through the hub (with the scripts
    ''' of the web root's assets), then evaluates it; every step is reported to the calling page only.
    ''' </summary>
    <Fact>
    Public Sub MDTHub_CreatesAndEvaluatesTheDatabase()
        ' The first eight hex digits of a new GUID give each run a database name that no earlier
        ' run used, so the first upgrade must create it.
        Using domain As New SettingsDomain("MDTDBServer", MDTDatabase.Server, "MDTDBName", "MDT009_H" & Guid.NewGuid.ToString("N").Substring(0, 8))
            Dim sent = domain.Run(AddressOf CreateAndEvaluate)
            ' The first block is the first upgrade call: the database is created, the front-end
            ' extensions are added, and enhanced security is turned on and saved. Connection
            ' messages are left out of both blocks before comparing.
            Assert.Equal({"c1 MDTHub.clearStatus()", "c1 MDTHub.setStatus(Creating MDT Database)", "c1 MDTHub.setStatus(Executing SQL script BDDAdminDB.sql)",
                          "c1 MDTHub.setStatus(Adding FrontEnd extensions.)", "c1 MDTHub.setStatus(Executing SQL script UpgradeMDTDB6.sql)",
                          "c1 MDTHub.setStatus(Database has been created/updgraded. Please save your changes!)", "c1 MDTHub.setEnhancedSecurity(True)",
                          "c1 MDTHub.setStatus(Changes will be saved now automatically.)", "c1 MDTHub.saveChanges()"},
                         sent.TakeWhile(Function(m) m <> "--").Where(Function(m) Not m.Contains("Connecting to Database")))
            ' The database named again in other letter case is found, not created a second time.
            Assert.Equal({"c1 MDTHub.clearStatus()", "c1 MDTHub.setStatus(Adding FrontEnd extensions.)", "c1 MDTHub.setStatus(Executing SQL script UpgradeMDTDB6.sql)",
                          "c1 MDTHub.setStatus(Database has been created/updgraded. Please save your changes!)", "c1 MDTHub.setEnhancedSecurity(True)",
                          "c1 MDTHub.setStatus(Changes will be saved now automatically.)", "c1 MDTHub.saveChanges()"},
                         sent.SkipWhile(Function(m) m <> "--").Skip(1).TakeWhile(Function(m) m <> "--").Where(Function(m) Not m.Contains("Connecting to Database")))
            ' The last line sent is the evaluation's report of what it found.
            Assert.StartsWith("c1 MDTHub.setStatus(Found <span class=""highlightversion"">MDT FrontEnd Version 2 Database</span>.", sent.Last)
        End Using
    End Sub

    Private Shared Function CreateAndEvaluate() As String()
        Dim connection As New Recorder
        Dim hub = Connect(Of MDTHub)(connection, Nothing)
        Dim server = System.Web.Configuration.WebConfigurationManager.AppSettings("MDTDBServer"), name = System.Web.Configuration.WebConfigurationManager.AppSettings("MDTDBName")
        hub.upgradeMDTDatabase(server, name, False, "sa", "sa")
        ' Markers added to the same list split the three calls' messages into the blocks compared
        ' above.
        connection.Sent.Add("--")
        hub.upgradeMDTDatabase(server, name.ToUpperInvariant, False, "sa", "sa")
        connection.Sent.Add("--")
        hub.evaluateMDTDatabase(server, name, False, "sa", "sa")
        Return connection.Sent.ToArray
    End Function

End Class
