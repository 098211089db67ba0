Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web.Script.Serialization
Imports Xunit

''' <summary>
''' The program as start.sh runs it: its web root made by webroot.sh from the build (with a fresh
''' web.config), served by the web server stand-in on a free port of 127.0.0.1, stubs/vbnc first on
''' PATH. Requests sign in by HTTP Basic as CORP\admin. The database server is the SQL Server stand-in.
''' </summary>
Public Class WebProgram
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own web root under the temp folder, named by a fresh GUID; Dispose
    ''' deletes the whole tree.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "MDT009_web_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Url As String
    ''' <summary>
    ''' Kept so Dispose can stop the server process.
    ''' </summary>
    Private ReadOnly Server As Process
    ''' <summary>
    ''' One serializer builds every hub request and reads every hub reply.
    ''' </summary>
    Private ReadOnly Json As New JavaScriptSerializer()

    ''' <summary>
    ''' The order is required: the web root must exist before the server starts from it, and the
    ''' port must be chosen before both Url and the server's command line are built.
    ''' </summary>
    Sub New()
        Dim repo As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up parent folders from the test output until one holds SelraVik.slnx, and takes
        ' that folder as the repository root for the scripts and stubs.
        While Not File.Exists(Path.Combine(repo, "SelraVik.slnx"))
            repo = Path.GetDirectoryName(repo.TrimEnd(Path.DirectorySeparatorChar))
        End While
        ' Both paths are quoted for bash. WaitForExit keeps the server from starting on a
        ' half-built root.
        Process.Start("bash", String.Format("""{0}"" ""{1}""", Path.Combine(repo, "009_SelraVikMDTWeb", "webroot.sh"), Root)).WaitForExit()

        ' Port 0 makes the system pick a free loopback port. The listener is stopped right away so
        ' the server can bind the same port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Url = "http://127.0.0.1:" & port

        ' The server gets the web root and the port as its two arguments.
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" {2}", Path.Combine(Root, "bin", "WebServer.exe"), Root, port))
        ' UseShellExecute must be False for the output redirection and the environment changes
        ' below to apply.
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        ' The repository's stubs folder comes first on PATH, so programs there are found before
        ' any of the same name elsewhere.
        start.EnvironmentVariables("PATH") = Path.Combine(repo, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH")
        ' MONO_IOMAP=all lets mono resolve paths regardless of letter case and backslashes.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Server = Process.Start(start)
        ' Blocks until the server writes its first output line, so no request is sent before that.
        Server.StandardOutput.ReadLine()
    End Sub

    ''' <summary>Status, Location and body of a request, signed in or not; a body makes it a POST.</summary>
    Public Function Request(RelativeUrl As String, Optional Body As String = Nothing, Optional ContentType As String = "application/x-www-form-urlencoded", Optional SignedIn As Boolean = True) As Tuple(Of Integer, String, String, WebHeaderCollection)
        Dim web = CType(WebRequest.Create(Url & RelativeUrl), HttpWebRequest)
        ' Redirects are not followed, so tests can check a 302 status and its Location themselves.
        web.AllowAutoRedirect = False
        ' 300000 ms is five minutes, which leaves room for slow calls such as a database upgrade.
        web.Timeout = 300000
        ' Credentials are sent up front rather than after a challenge. SignedIn:=False leaves the
        ' header out, which is how the 401 is reached.
        If SignedIn Then web.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes("CORP\admin:secret"))
        ' Any body that is not Nothing, even an empty one, turns the request into a POST;
        ' otherwise it stays a GET.
        If Body IsNot Nothing Then
            web.Method = "POST"
            web.ContentType = ContentType
            Dim bytes = Encoding.UTF8.GetBytes(Body)
            Using stream = web.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        ' GetResponse throws for 4xx and 5xx statuses. Taking the response from the exception
        ' turns those into normal results, while failures with no response still throw.
        Try
            response = CType(web.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using reader As New StreamReader(response.GetResponseStream())
            ' Item1 is the status code, Item2 the Location header (Nothing when absent), Item3 the
            ' body and Item4 all response headers.
            Return Tuple.Create(CInt(response.StatusCode), response.Headers("Location"), reader.ReadToEnd(), response.Headers)
        End Using
    End Function

    ''' <summary>Calls a hub method the way the page script does (~/signalr); returns its answer and the client calls it made.</summary>
    Public Function CallHub(Hub As String, Method As String, ParamArray Args As Object()) As Tuple(Of Dictionary(Of String, Object), List(Of String))
        ' Three requests share one connection: connect opens it for the hub and returns its
        ' ConnectionId, send calls the method under that id, and poll fetches the client calls
        ' queued for it.
        Dim connection = Json.Deserialize(Of Dictionary(Of String, Object))(Request("/signalr/connect", Json.Serialize(New With {.Hubs = {Hub}}), "application/json").Item3)("ConnectionId")
        ' The send reply is kept as a dictionary; for an unknown method it holds an "Error" entry.
        Dim answer = Json.Deserialize(Of Dictionary(Of String, Object))(Request("/signalr/send", Json.Serialize(New With {.ConnectionId = connection, .Hub = Hub, .Method = Method, .Args = Args}), "application/json").Item3)
        Dim calls As New List(Of String)
        ' Each polled message becomes text such as "setStatus(text)": the method name, then its
        ' arguments joined by ", ".
        For Each message As Dictionary(Of String, Object) In Json.Deserialize(Of Object())(Request("/signalr/poll", Json.Serialize(New With {.ConnectionId = connection}), "application/json").Item3)
            calls.Add(message("Method") & "(" & String.Join(", ", CType(message("Args"), IEnumerable).Cast(Of Object)) & ")")
        Next
        Return Tuple.Create(answer, calls)
    End Function

    ''' <summary>An application setting as saved in the web root's web.config.</summary>
    Public Function Setting(Key As String) As String
        ' The file is read fresh on each call, so a save made by the program shows at once. Single
        ' throws if the key is absent or repeated.
        Return XDocument.Load(Path.Combine(Root, "web.config")).Root.Element("appSettings").Elements("add").Single(Function(e) e.@key = Key).@value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waiting for the exit after Kill ensures the process has stopped before its web root is
        ' deleted.
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>The start page, and what it sends to before a database is configured.</summary>
Public Class W1_StartTests
    Implements IClassFixture(Of WebProgram)
    ''' <summary>
    ''' Through IClassFixture, xUnit builds one WebProgram for all tests of this class and disposes
    ''' it afterwards.
    ''' </summary>
    Private ReadOnly Web As WebProgram

    Sub New(Web As WebProgram)
        Me.Web = Web
    End Sub

    <Fact>
    Public Sub StartPageSendsToTheMDTConfigurationWhileNoDatabaseIsSet()
        ' While no database is saved, the start page redirects to the configuration page.
        Dim home = Web.Request("/")
        Assert.Equal(302, home.Item1)
        Assert.Equal("/Admin/MDTConf", home.Item2)

        ' These pages answer without a database.
        Assert.Contains("Release history", Web.Request("/Home/About").Item3)
        Assert.Contains("MDT FrontEnd Version 2", Web.Request("/Home/ReleaseHistory").Item3)
        Assert.Contains("You have no permission", Web.Request("/Home/NoAccess").Item3)
    End Sub

    <Fact>
    Public Sub MDTConfigurationAsksForASignIn()
        Dim page = Web.Request("/Admin/MDTConf", SignedIn:=False)
        Assert.Equal(401, page.Item1)
        Assert.StartsWith("Basic", page.Item4("WWW-Authenticate"))
        ' Once signed in, the page shows the user name sent in the header.
        Assert.Contains("CORP\admin", Web.Request("/Admin/MDTConf").Item3)
    End Sub
End Class

''' <summary>The MDT configuration page shows the server's databases and saves the settings.</summary>
Public Class W2_MDTConfTests
    Implements IClassFixture(Of WebProgram)
    Private ReadOnly Web As WebProgram

    Sub New(Web As WebProgram)
        Me.Web = Web
    End Sub

    <Fact>
    Public Sub SavesTheSettingsListsTheServersDatabasesAndTheStartPageShows()
        Dim name = "MDT009_W2" & Guid.NewGuid.ToString("N").Substring(0, 8)
        MDTDatabase.Create(name)
        ' Fields shared by the save and the cancel posts. The server is escaped because its text
        ' may hold characters that are not allowed in a form value.
        Dim settings = "MDTDBServer=" & Uri.EscapeDataString(MDTDatabase.Server) & "&MDTDBUsername=sa&MDTDBPassword=sa&MDTDBIntegratedSecurity=false&EnhancedSecurity=false"

        ' SaveChanges=Save writes the fields to web.config and redirects back to the configuration
        ' page.
        Dim save = Web.Request("/Admin/MDTConf/Update", settings & "&MDTDBName=" & name & "&SaveChanges=Save")
        Assert.Equal(302, save.Item1)
        Assert.Equal("/Admin/MDTConf", save.Item2)
        Assert.Equal(MDTDatabase.Server, Web.Setting("MDTDBServer"))
        Assert.Equal(name, Web.Setting("MDTDBName"))
        ' ADDomain is not posted, so it is stored as an empty value.
        Assert.Equal("", Web.Setting("ADDomain"))

        ' SaveChanges=Cancel with a different name writes nothing, so the saved name stays.
        Web.Request("/Admin/MDTConf/Update", settings & "&MDTDBName=Other&SaveChanges=Cancel")
        Assert.Equal(name, Web.Setting("MDTDBName"))

        Dim page = Web.Request("/Admin/MDTConf").Item3
        ' The new database is offered as an option, while master is not.
        Assert.Contains("<option value=""" & name & """>", page)
        Assert.DoesNotContain("<option value=""master"">", page)
        ' With a database saved, the start page answers 200 instead of redirecting.
        Assert.Equal(200, Web.Request("/").Item1)
    End Sub
End Class

''' <summary>The page's script creates and evaluates the database through MDTHub on ~/signalr.</summary>
Public Class W3_MDTHubRouteTests
    Implements IClassFixture(Of WebProgram)
    Private ReadOnly Web As WebProgram

    Sub New(Web As WebProgram)
        Me.Web = Web
    End Sub

    <Fact>
    Public Sub CreatesAndEvaluatesTheDatabaseThroughTheHubRoute()
        Dim name = "MDT009_W3" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' The database does not exist beforehand. Item2 holds the client calls the upgrade made.
        Dim upgrade = Web.CallHub("MDTHub", "upgradeMDTDatabase", MDTDatabase.Server, name, False, "sa", "sa").Item2
        Assert.Contains("setStatus(Executing SQL script UpgradeMDTDB6.sql)", upgrade)
        ' The upgrade ends with exactly these three client calls, in this order.
        Assert.Equal({"setEnhancedSecurity(True)", "setStatus(Changes will be saved now automatically.)", "saveChanges()"}, upgrade.Skip(upgrade.Count - 3))

        Dim evaluate = Web.CallHub("MDTHub", "evaluateMDTDatabase", MDTDatabase.Server, name, False, "sa", "sa").Item2
        Assert.Contains(evaluate, Function(c) c.Contains("MDT FrontEnd Version 2 Database"))

        ' An unknown hub method is answered with an "Error" entry in the reply, not with a failed
        ' request.
        Assert.Contains("no method 'nosuch'", CStr(Web.CallHub("MDTHub", "nosuch").Item1("Error")))
    End Sub
End Class

''' <summary>An error of an Admin page, logged as for users who see the custom error page, read on the error log page (Admin/Elmah).</summary>
Public Class ErrorLogPageTests
    Implements IClassFixture(Of WebProgram)
    Private ReadOnly Web As WebProgram

    Sub New(Web As WebProgram)
        Me.Web = Web
    End Sub

    <Fact>
    Public Sub TheErrorOfAPageIsListedAndShownInFull()
        ' Only db.Name is used, for the settings posted below.
        Dim db As New MDTDatabase
        Dim config = Path.Combine(Web.Root, "web.config")
        ' Turning customErrors from RemoteOnly to On makes local requests get the custom error
        ' page, as remote users do. The file is edited in place before any page is requested.
        File.WriteAllText(config, File.ReadAllText(config).Replace("mode=""RemoteOnly""", "mode=""On"""))
        ' Points the program at db, so Admin pages read that database.
        Web.Request("/Admin/MDTConf/Update", "MDTDBServer=" & Uri.EscapeDataString(MDTDatabase.Server) & "&MDTDBUsername=sa&MDTDBPassword=sa&MDTDBIntegratedSecurity=false&EnhancedSecurity=false&MDTDBName=" & db.Name & "&SaveChanges=Save")

        Assert.Equal(200, Web.Request("/Role").Item1) ' the roles pages beside the Admin area's RoleController
        ' No user 999 exists in the new database, and its edit page answers 500.
        Assert.Equal(500, Web.Request("/Admin/User/Edit/999").Item1)
        Dim log = Web.Request("/Admin/Elmah").Item3
        Assert.Contains("System.NullReferenceException", log)
        ' Takes the path of the first detail link on the log page; Groups(1) is the path without
        ' the surrounding href quotes.
        Dim detail = Text.RegularExpressions.Regex.Match(log, "href=""(/Admin/Elmah/detail\?id=[^""]+)""").Groups(1).Value
        ' The detail page names the signed-in user and the failing path.
        Assert.Contains("CORP\admin /Admin/User/Edit/999", Web.Request(detail).Item3)
    End Sub
End Class
