Imports System.Collections.Specialized
Imports SelraVik.MDT.Web
Imports Xunit

Public Class UtilitiesTests

    <Fact>
    Public Sub CreateConnectionString_NamedInstancesAndSecurity()
        ' The two forms differ in more than the EF wrapping: here the EF form writes Integrated
        ' Security=True and the SqlClient form writes SSPI.
        Dim sql = Utilities.ConnectionStringType.SQLConnection, ef = Utilities.ConnectionStringType.EFConnection
        ' The database argument "SQLEXPRESS\MDT" is split at the backslash. The part before it
        ' joins the server as the named instance (sql01\SQLEXPRESS), and the part after becomes
        ' the catalog (MDT).
        Assert.Equal("Data Source=sql01\SQLEXPRESS;Initial Catalog=MDT;Integrated Security=True;", Utilities.CreateConnectionString("sql01", "SQLEXPRESS\MDT", True, "", "", ef))
        Assert.Equal("Data Source=sql01;Initial Catalog=MDT;Integrated Security=SSPI;", Utilities.CreateConnectionString("sql01", "MDT", True, "", "", sql))
        ' An empty database name leaves Initial Catalog out. Without integrated security, the user
        ' id and password are written in its place.
        Assert.Equal("Data Source=sql01;User id=sa;password=pw;", Utilities.CreateConnectionString("sql01", "", False, "sa", "pw", sql))
        ' A password holding a semicolon comes back wrapped in double quotes, so the semicolon
        ' stays inside the value instead of starting a new key.
        Assert.Equal("Data Source=sql01;User id=sa;password=""se;cret"";", Utilities.CreateConnectionString("sql01", "", False, "sa", "se;cret", sql))
        ' An empty server gives an empty string even when the other arguments are valid.
        Assert.Equal("", Utilities.CreateConnectionString("", "MDT", True, "", "", sql))
    End Sub

    <Fact>
    Public Sub GetConfigValue_MissingOrEmptyGiveTheDefault()
        ' "Port" has a value, "Empty" holds an empty string and "Missing" is absent, which covers
        ' the three lookup outcomes.
        Dim config As New NameValueCollection From {{"Empty", ""}, {"Port", "8080"}}
        Assert.Equal("8080", Utilities.GetConfigValue(config, "Port", "80"))
        ' An empty value is treated like a missing key and gives the default.
        Assert.Equal("80", Utilities.GetConfigValue(config, "Empty", "80"))
        Assert.Equal("80", Utilities.GetConfigValue(config, "Missing", "80"))
    End Sub

    ''' <summary>
    ''' The settings as the web program reads them: the Entity Framework form wraps the SqlClient
    ''' string, only the exact text "True" turns enhanced security on, and a missing key stops
    ''' GetConfiguration where it stands.
    ''' </summary>
    <Fact>
    Public Sub Settings_ConnectionStringsAndConfiguration()
        ' The arguments alternate key and value. ADDomain is not among them, which is why the last
        ' expected string ends with empty parentheses.
        Using domain As New SettingsDomain("EnhancedSecurity", "true", "MDTDBServer", "sql01", "MDTDBName", "MDT",
                                           "MDTDBIntegratedSecurity", "False", "MDTDBUser", "sa", "MDTDBPassword", "pw")
            ' ReadSettings runs through domain.Run, so its reads see these pairs.
            Dim result = domain.Run(AddressOf ReadSettings)
            ' With integrated security "False", both strings carry the user and password. The EF
            ' string quotes the SqlClient text plus MultipleActiveResultSets=True after its
            ' metadata and provider parts. The lower-case "true" still shows as True in the
            ' configuration fields, yet EnhancedSecurity() gives False.
            Assert.Equal({"Data Source=sql01;Initial Catalog=MDT;User id=sa;password=pw;",
                          "metadata=res://*/MDT.csdl|res://*/MDT.ssdl|res://*/MDT.msl;provider=System.Data.SqlClient;provider connection string="";Data Source=sql01;Initial Catalog=MDT;User id=sa;password=pw;MultipleActiveResultSets=True"";",
                          "False", "True sql01 MDT False sa pw ()"}, result)
        End Using
    End Sub

    ''' <summary>
    ''' Returns four strings in the order the test compares: the SqlClient string, the EF string,
    ''' the EnhancedSecurity result, and the configuration fields joined by spaces. ADDomain is put
    ''' in parentheses so an empty value stays visible.
    ''' </summary>
    Private Shared Function ReadSettings() As String()
        Dim config = Utilities.GetConfiguration()
        Return {Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.SQLConnection),
                Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection),
                Utilities.EnhancedSecurity().ToString(),
                String.Join(" ", config.EnhancedSecurity, config.MDTDBServer, config.MDTDBName, config.MDTDBIntegratedSecurity, config.MDTDBUser, config.MDTDBPassword, "(" & config.ADDomain & ")")}
    End Function

    ''' <summary>
    ''' The version is told from the tables a database holds; each message follows from the flags.
    ''' </summary>
    <Fact>
    Public Sub DatabaseVersion_FromTables()
        ' An eight-digit random hex suffix gives each run its own database name, so repeated runs
        ' never meet an earlier database.
        Dim name = "MDT009_V" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' Only these three tables are created, and the version is judged from them alone.
        MDTDatabase.Create(name, "CREATE TABLE ComputerIdentity (ID int)", "CREATE TABLE Descriptions (ID int)", "CREATE TABLE Groups (ID int)")
        Dim log As New List(Of String)
        ' The arguments are: message callback, server, database, integrated security off, user and
        ' password.
        Dim version = Utilities.GetDatabaseVersion(Sub(m) log.Add(m), MDTDatabase.Server, name, False, "sa", "sa")
        ' The tables match three version flags at once, so the result is their Or-combination
        ' rather than a single value.
        Assert.Equal(Utilities.FrontEndDatabaseVersion.MDT2008 Or Utilities.FrontEndDatabaseVersion.MDT2010 Or Utilities.FrontEndDatabaseVersion.MDT2012, version)

        log.Clear()
        ' Only the last message is checked; any earlier ones evaluateMDTDatabase logs are not.
        Utilities.evaluateMDTDatabase(Sub(m) log.Add(m), MDTDatabase.Server, name, False, "sa", "sa")
        Assert.Equal("Found MDT FrontEnd Version 1 Database. Please upgrade the database to be used with this FrontEnd.", log.Last)

        log.Clear()
        ' An empty password with integrated security off ends the evaluation at once: the log
        ' holds this one message and nothing else.
        Utilities.evaluateMDTDatabase(Sub(m) log.Add(m), MDTDatabase.Server, name, False, "sa", "")
        Assert.Equal({"Please supply Username and Password or set to integrated security for authentication."}, log)
        Assert.Equal(Utilities.FrontEndDatabaseVersion.NoMDT, Utilities.GetDatabaseVersion(Sub(m) log.Add(m), "127.0.0.1,1", name, False, "sa", "sa"))
    End Sub

End Class
