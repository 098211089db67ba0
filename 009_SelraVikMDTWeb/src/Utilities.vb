' Reads and writes the application's appSettings, builds SQL and Entity Framework connection
' strings for the MDT and SCCM databases, classifies an MDT database by the tables it holds, and
' protects strings with DPAPI. The connection helpers read server, database, security mode and
' credentials from configuration and pass them through CreateConnectionString. When asked, they
' then wrap the result in Entity Framework metadata. evaluateMDTDatabase drives
' GetDatabaseVersion, which opens a SqlConnection, ORs one FrontEndDatabaseVersion flag per
' recognised table and reports through the caller's Log delegate. The database warning is kept
' both in Application state and in the FrontEndSettings configuration section, and
' SetDatabaseWarning and ClearDatabaseWarning update both.
Imports System.Data.SqlClient
Imports System.Security
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web
Imports System.Web.Configuration
Imports System.Configuration
Imports Elmah
Imports SelraVik

Public Module Utilities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Selects what CreateConnectionString and the connection helpers return: a plain SqlClient
    ''' string, or one that GetMDTDBConnectionString and GetSCCMDBConnectionString wrap in Entity
    ''' Framework metadata.
    ''' </summary>
    Public Enum ConnectionStringType
        SQLConnection
        EFConnection
    End Enum
    ''' <summary>
    ''' Bit flags that GetDatabaseVersion ORs together, one per group of recognised tables, so a
    ''' combined value such as 7 means MDT2008, MDT2010 and MDT2012 tables were all found.
    ''' FrontEndVersion1 has the same value as MDT2012, so the two cannot be told apart in a
    ''' combined value.
    ''' </summary>
    <FlagsAttribute()> _
    Public Enum FrontEndDatabaseVersion
        NoMDT = 0
        MDT2008 = 1
        MDT2010 = 2
        MDT2012 = 4
        FrontEndVersion1 = 4
        FrontEndVersion2Beta1 = 8
        FrontendVersion2Beta2 = 16
    End Enum

    ''' <summary>
    ''' Returns the configured value for configKey, or defaultValue when the key is missing or
    ''' empty. A missing key or a null collection makes ToString throw, and the Catch turns that
    ''' into the default. For example, with a default of 30, an absent key yields 30 and an empty
    ''' value also yields 30.
    ''' </summary>
    Public Function GetConfigValue(ByVal config As System.Collections.Specialized.NameValueCollection, ByVal configKey As String, ByVal defaultValue As Object) As Object
        Dim value As Object
        Try
            value = config.Item(configKey)
            value = If(String.IsNullOrEmpty(value.ToString()), defaultValue, value)
        Catch
            value = defaultValue
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Gives True only when the EnhancedSecurity app setting compares equal to "True"; a missing
    ''' key, an empty value or any other text gives False.
    ''' </summary>
    Public Function EnhancedSecurity() As Boolean
        Try
            Dim configSetting As String = WebConfigurationManager.AppSettings.Item("EnhancedSecurity")
            If ((configSetting <> "") AndAlso (configSetting = "True")) Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same rule as EnhancedSecurity, but for the ReturnAllOnInitialSCCMSearch key.
    ''' </summary>
    Public Function ReturnAllOnInitialSCCMSearch() As Boolean
        Try
            Dim configSetting As String = WebConfigurationManager.AppSettings.Item("ReturnAllOnInitialSCCMSearch")
            If ((configSetting <> "") AndAlso (configSetting = "True")) Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds the MDT connection string from the MDTDB* app settings. An empty server makes
    ''' CreateConnectionString return "", so the EF wrapping is skipped and the caller gets an empty
    ''' string; any exception is only traced and also leaves the empty string.
    ''' </summary>
    Public Function GetMDTDBConnectionString(ByVal ConnectionType As ConnectionStringType) As String
        Dim MDTDBConnectionString As String = String.Empty
        Try
            Dim MDTDBServer As String = WebConfigurationManager.AppSettings.Item("MDTDBServer")
            Dim MDTDBName As String = WebConfigurationManager.AppSettings.Item("MDTDBName")
            ' Read as text and converted to Boolean when passed to CreateConnectionString; text
            ' that does not convert throws, and the Catch then leaves the result empty.
            Dim MDTDBIntegratedSecurity As String = WebConfigurationManager.AppSettings.Item("MDTDBIntegratedSecurity")
            Dim MDTDBUsername As String = WebConfigurationManager.AppSettings.Item("MDTDBUser")
            Dim MDTDBPassword As String = WebConfigurationManager.AppSettings.Item("MDTDBPassword")

            MDTDBConnectionString = CreateConnectionString(MDTDBServer, MDTDBName, MDTDBIntegratedSecurity, MDTDBUsername, MDTDBPassword, ConnectionType)
            ' The wrapper puts MultipleActiveResultSets=True directly after the inner string and
            ' relies on the trailing ";" that CreateConnectionString puts on every non-empty
            ' result. For example, "Data Source=S;Initial Catalog=D;Integrated Security=True;"
            ' ends up inside the quoted provider connection string as "...Integrated
            ' Security=True;MultipleActiveResultSets=True".
            If (Not String.IsNullOrEmpty(MDTDBConnectionString) AndAlso ConnectionType = ConnectionStringType.EFConnection) Then
                MDTDBConnectionString = String.Format("metadata=res://*/MDT.csdl|res://*/MDT.ssdl|res://*/MDT.msl;provider=System.Data.SqlClient;provider connection string="";{0}MultipleActiveResultSets=True"";", MDTDBConnectionString)
            End If

        Catch ex As Exception
            ' The error is only traced, so callers must treat an empty string as failure.
            Trace.WriteLine(ex.Message)
        End Try

        Return MDTDBConnectionString
    End Function

    ''' <summary>
    ''' Works like GetMDTDBConnectionString but uses the SCCMDB* settings and the SCCM2007 model
    ''' resources. Here the integrated-security text is converted to Boolean when it is assigned,
    ''' still inside the Try.
    ''' </summary>
    Public Function GetSCCMDBConnectionString(ByVal ConnectionType As ConnectionStringType) As String
        Dim SCCMDBConnectionString As String = String.Empty
        Try
            Dim SCCMDBServer As String = WebConfigurationManager.AppSettings.Item("SCCMDBServer")
            Dim SCCMDBName As String = WebConfigurationManager.AppSettings.Item("SCCMDBName")
            Dim SCCMDBIntegratedSecurity As Boolean = WebConfigurationManager.AppSettings.Item("SCCMDBIntegratedSecurity")
            Dim SCCMDBUsername As String = WebConfigurationManager.AppSettings.Item("SCCMDBUser")
            Dim SCCMDBPassword As String = WebConfigurationManager.AppSettings.Item("SCCMDBPassword")

            SCCMDBConnectionString = CreateConnectionString(SCCMDBServer, SCCMDBName, SCCMDBIntegratedSecurity, SCCMDBUsername, SCCMDBPassword, ConnectionType)
            If (Not String.IsNullOrEmpty(SCCMDBConnectionString) AndAlso ConnectionType = ConnectionStringType.EFConnection) Then
                SCCMDBConnectionString = String.Format("metadata=res://*/SCCM2007.csdl|res://*/SCCM2007.ssdl|res://*/SCCM2007.msl;provider=System.Data.SqlClient;provider connection string="";{0}MultipleActiveResultSets=True"";", SCCMDBConnectionString)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

        Return SCCMDBConnectionString
    End Function

    ''' <summary>
    ''' Assembles a SqlClient-style string piece by piece. An empty Server returns "" at once, and
    ''' an empty Database leaves out Initial Catalog. Both security branches end the result with
    ''' ";".
    ''' </summary>
    Public Function CreateConnectionString(ByVal Server As String, ByVal Database As String, ByVal IntegratedSecurity As Boolean, ByVal Username As String, ByVal Password As String, ByVal ConnectionType As ConnectionStringType) As String
        Dim ConnectionString As String

        If (Server <> "") Then
            ConnectionString = "Data Source=" & Server
        Else
            Return ""
        End If
        If (Database <> "") Then
            ' A Database of the form Instance\Name moves the instance onto the server; for
            ' example, Server "SQL01" with Database "MDTI\MDT" gives "Data
            ' Source=SQL01\MDTI;Initial Catalog=MDT". Only the first two backslash-separated parts
            ' are used.
            If Database.Contains("\") Then
                ' We need to check for named instances
                Dim result As String() = Database.Split(New [Char]() {"\"c})
                ConnectionString = ConnectionString & "\" & result(0)
                Database = result(1)
            End If
            ConnectionString = ConnectionString & ";Initial Catalog=" & Database
        End If

        ' The EF form writes Integrated Security=True and the plain form writes SSPI; SqlClient
        ' reads both as Windows authentication.
        If IntegratedSecurity = True Then
            If (ConnectionType = ConnectionStringType.EFConnection) Then
                ConnectionString = ConnectionString & ";Integrated Security=True;"
            Else
                ConnectionString = ConnectionString & ";Integrated Security=SSPI;"
            End If
        Else
            ' Values are quoted where they hold a separator or quote; plain values stay as they are.
            Dim Credentials As New StringBuilder()
            System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(Credentials, "User id", Username)
            System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(Credentials, "password", Password)
            Dim CredentialText As String = Credentials.ToString()
            ' The EF form is later wrapped in a double-quoted value, so inner quotes are doubled.
            If (ConnectionType = ConnectionStringType.EFConnection) Then
                CredentialText = CredentialText.Replace("""", """""")
            End If
            ' AppendKeyValuePair puts ";" between the pairs, giving for example "Data
            ' Source=S;Initial Catalog=D;User id=sa;password=x;".
            ConnectionString = ConnectionString & ";" & CredentialText & ";"
        End If

        Return ConnectionString
    End Function

    ''' <summary>
    ''' Copies the settings into a new Configuration object in a fixed order. A missing key makes
    ''' ToString throw, so the fields read before it are filled and the rest keep their defaults;
    ''' the error is only traced.
    ''' </summary>
    Public Function GetConfiguration() As SelraVik.MDT.Web.Configuration
        Dim ConfiguarionSettings As SelraVik.MDT.Web.Configuration = New SelraVik.MDT.Web.Configuration()


        Try
            ConfiguarionSettings.EnhancedSecurity = WebConfigurationManager.AppSettings.Item("EnhancedSecurity").ToString()
            ConfiguarionSettings.MDTDBServer = WebConfigurationManager.AppSettings.Item("MDTDBServer").ToString()
            ConfiguarionSettings.MDTDBName = WebConfigurationManager.AppSettings.Item("MDTDBName").ToString()
            ConfiguarionSettings.MDTDBIntegratedSecurity = WebConfigurationManager.AppSettings.Item("MDTDBIntegratedSecurity").ToString()
            ConfiguarionSettings.MDTDBUser = WebConfigurationManager.AppSettings.Item("MDTDBUser").ToString()
            ConfiguarionSettings.MDTDBPassword = WebConfigurationManager.AppSettings.Item("MDTDBPassword").ToString()

            ConfiguarionSettings.ADDomain = WebConfigurationManager.AppSettings.Item("ADDomain").ToString()
            ConfiguarionSettings.ADUsername = WebConfigurationManager.AppSettings.Item("ADUsername").ToString()
            ConfiguarionSettings.ADPassword = WebConfigurationManager.AppSettings.Item("ADPassword").ToString()

        Catch ex As Exception
            Trace.WriteLine(ex.Message, "GetConfiguration")
            Trace.WriteLine(ex.InnerException, "GetConfiguration")
        End Try

        Return ConfiguarionSettings

    End Function

    ''' <summary>
    ''' Writes the given values into the application-root configuration and saves it. It returns
    ''' True only if no exception escaped before Save completed. The configuration is opened outside
    ''' the Try, so a failure there reaches the caller.
    ''' </summary>
    Public Function SetConfiguration(ByVal Configuration As SelraVik.MDT.Web.Configuration) As Boolean
        Dim Config As System.Configuration.Configuration
        Dim Success As Boolean = False

        Config = WebConfigurationManager.OpenWebConfiguration("~")

        Try
            ' Values are stored as their ToString text; EnhancedSecurity() later treats only
            ' "True" as enabled.
            SetAppSetting(Config, "EnhancedSecurity", Configuration.EnhancedSecurity.ToString())

            SetAppSetting(Config, "MDTDBServer", Configuration.MDTDBServer)
            SetAppSetting(Config, "MDTDBName", Configuration.MDTDBName)
            SetAppSetting(Config, "MDTDBIntegratedSecurity", Configuration.MDTDBIntegratedSecurity.ToString())
            SetAppSetting(Config, "MDTDBUser", Configuration.MDTDBUser)
            SetAppSetting(Config, "MDTDBPassword", Configuration.MDTDBPassword)

            ' Each AD entry is written only when ADDomain is non-empty; otherwise the stored
            ' values are left as they were.
            If (Not String.IsNullOrEmpty(Configuration.ADDomain)) Then
                SetAppSetting(Config, "ADDomain", Configuration.ADDomain)
            End If

            If (Not String.IsNullOrEmpty(Configuration.ADDomain)) Then
                SetAppSetting(Config, "ADUsername", Configuration.ADUsername)
            End If

            If (Not String.IsNullOrEmpty(Configuration.ADDomain)) Then
                SetAppSetting(Config, "ADPassword", Configuration.ADPassword)
            End If

            ' SetAppSetting traces its own errors, so Success reflects only whether this Save
            ' succeeded. Full: Mono's Modified save leaves out every setting it did not change.
            Config.Save(ConfigurationSaveMode.Full)

            ' Give the system some time
            Threading.Thread.Sleep(100)

            Success = True

        Catch ex As Exception
            Trace.WriteLine(ex.Message, "SetConfiguration")
            Trace.WriteLine(ex.InnerException, "SetConfiguration")
        End Try

        Return Success

    End Function

    ''' <summary>
    ''' Adds the key when it is absent or overwrites its value, and changes only the in-memory
    ''' Configuration, so nothing persists until the caller saves. A Nothing configuration is
    ''' ignored, and errors are traced rather than thrown, so one failed setting does not stop the
    ''' later ones.
    ''' </summary>
    Private Sub SetAppSetting(ByRef Configuration As System.Configuration.Configuration, ByVal Setting As String, ByVal Value As String)
        Try
            If (Not Configuration Is Nothing) Then
                If Configuration.AppSettings.Settings(Setting) Is Nothing Then
                    Configuration.AppSettings.Settings.Add(Setting, Value)
                Else
                    Configuration.AppSettings.Settings.Item(Setting).Value = Value
                End If

            End If
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "SetConfiguration")
            Trace.WriteLine(ex.InnerException, "SetConfiguration")

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when FrontEndSettings holds a non-empty CheckDatabaseConsistency value,
    ''' whatever the text. Any error, including a missing section, is raised to ELMAH. The function
    ''' then ends without a Return, which gives the Boolean default False.
    ''' </summary>
    Public Function CheckDatabaseWarning() As Boolean
        Try
            Dim Config As System.Configuration.Configuration
            Dim FrontEndSettings As AppSettingsSection

            Config = WebConfigurationManager.OpenWebConfiguration("~")

            ' The section is treated as an AppSettingsSection; a section of another type throws on
            ' assignment, and a missing one fails on the next line, both caught below.
            FrontEndSettings = Config.GetSection("FrontEndSettings")

            If IsNothing(FrontEndSettings.Settings.Item("CheckDatabaseConsistency")) OrElse String.IsNullOrEmpty(FrontEndSettings.Settings.Item("CheckDatabaseConsistency").Value) Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ErrorSignal.FromCurrentContext().Raise(ex)
        End Try
    End Function

    ''' <summary>
    ''' Raises the consistency warning in two places: Application state for the running application
    ''' and the FrontEndSettings section so that it persists. The Application value is written under
    ''' Lock so concurrent requests see a whole update. It is set before the configuration is
    ''' opened, so it stays set even if opening or saving fails.
    ''' </summary>
    Public Sub SetDatabaseWarning()
        Dim Config As System.Configuration.Configuration
        Dim FrontEndSettings As AppSettingsSection

        HttpContext.Current.Application.Lock()
        HttpContext.Current.Application("CheckDatabaseConsistency") = "Check"
        HttpContext.Current.Application.UnLock()

        Config = WebConfigurationManager.OpenWebConfiguration("~")

        Try

            FrontEndSettings = Config.GetSection("FrontEndSettings")

            If FrontEndSettings.Settings.Item("CheckDatabaseConsistency") Is Nothing Then
                FrontEndSettings.Settings.Add("CheckDatabaseConsistency", "Check")
            Else
                FrontEndSettings.Settings.Item("CheckDatabaseConsistency").Value = "Check"
            End If

            ' Raising the warning also switches EnhancedSecurity off in the same saved
            ' configuration.
            SetAppSetting(Config, "EnhancedSecurity", "False")

            Config.Save(ConfigurationSaveMode.Full)
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "SetDatabaseWarning")
            Trace.WriteLine(ex.InnerException, "SetDatabaseWarning")

        End Try

    End Sub

    ''' <summary>
    ''' Mirrors SetDatabaseWarning but stores an empty value, which CheckDatabaseWarning reads as no
    ''' warning. The key is kept rather than removed, and EnhancedSecurity is not switched back.
    ''' </summary>
    Public Sub ClearDatabaseWarning()
        Dim Config As System.Configuration.Configuration
        Dim FrontEndSettings As AppSettingsSection

        HttpContext.Current.Application.Lock()
        HttpContext.Current.Application("CheckDatabaseConsistency") = ""
        HttpContext.Current.Application.UnLock()

        Config = WebConfigurationManager.OpenWebConfiguration("~")

        Try

            FrontEndSettings = Config.GetSection("FrontEndSettings")

            If FrontEndSettings.Settings.Item("CheckDatabaseConsistency") Is Nothing Then
                FrontEndSettings.Settings.Add("CheckDatabaseConsistency", "")
            Else
                FrontEndSettings.Settings.Item("CheckDatabaseConsistency").Value = ""
            End If
            Config.Save(ConfigurationSaveMode.Full)

        Catch ex As Exception
            Trace.WriteLine(ex.Message, "SetDatabaseWarning")
            Trace.WriteLine(ex.InnerException, "SetDatabaseWarning")

        End Try

    End Sub

    ''' <summary>
    ''' Checks the inputs in order: server, then credentials unless integrated security is set, then
    ''' database name. It logs the first problem found, and only when all three pass does it query
    ''' the database and log one verdict. Log receives every message, including those from
    ''' GetDatabaseVersion.
    ''' </summary>
    Public Sub evaluateMDTDatabase(ByRef Log As Action(Of String), ByVal MDTDBServer As String, ByVal MDTDBName As String, ByVal MDTDBIntegratedSecurity As Boolean, ByVal MDTDBUsername As String, ByVal MDTDBPassword As String)
        If Not String.IsNullOrEmpty(MDTDBServer) Then
            If MDTDBIntegratedSecurity OrElse (Not String.IsNullOrEmpty(MDTDBUsername) AndAlso Not String.IsNullOrEmpty(MDTDBPassword)) Then
                If Not String.IsNullOrEmpty(MDTDBName) Then

                    Log(String.Format("Evaluating Database {0} on Server {1} ...", MDTDBName, MDTDBServer))

                    Dim DatabaseVersion As FrontEndDatabaseVersion = GetDatabaseVersion(Log, MDTDBServer, MDTDBName, MDTDBIntegratedSecurity, MDTDBUsername, MDTDBPassword)

                    ' The branches run from the fullest flag set downward, so each verdict needs
                    ' every earlier marker. For example, the tables ComputerIdentity and
                    ' Descriptions give 1 Or 2 = 3, which fails the first two tests and matches
                    ' the original-MDT branch. Descriptions alone (2) matches no branch and
                    ' reaches the final Else.
                    If (DatabaseVersion And (FrontEndDatabaseVersion.MDT2008 Or FrontEndDatabaseVersion.MDT2010 Or FrontEndDatabaseVersion.MDT2012 Or FrontEndDatabaseVersion.FrontEndVersion2Beta1)) = (FrontEndDatabaseVersion.MDT2008 Or FrontEndDatabaseVersion.MDT2010 Or FrontEndDatabaseVersion.MDT2012 Or FrontEndDatabaseVersion.FrontEndVersion2Beta1) Then
                        Log("Found MDT FrontEnd Version 2 Database. As this is Beta code, please execute the database upgrade script every time you download an updated version.")
                    ElseIf (DatabaseVersion And (FrontEndDatabaseVersion.MDT2008 Or FrontEndDatabaseVersion.MDT2010 Or FrontEndDatabaseVersion.MDT2012)) = (FrontEndDatabaseVersion.MDT2008 Or FrontEndDatabaseVersion.MDT2010 Or FrontEndDatabaseVersion.MDT2012) Then
                        Log("Found MDT FrontEnd Version 1 Database. Please upgrade the database to be used with this FrontEnd.")
                    ElseIf (DatabaseVersion And (FrontEndDatabaseVersion.MDT2008 Or FrontEndDatabaseVersion.MDT2010)) = (FrontEndDatabaseVersion.MDT2008 Or FrontEndDatabaseVersion.MDT2010) Then
                        Log("Found original MDT Database. Please upgrade the Database to be used with this FrontEnd.")
                    ElseIf (DatabaseVersion And FrontEndDatabaseVersion.MDT2008) = FrontEndDatabaseVersion.MDT2008 Then
                        Log("This is a MDT 2008 Database. You really should consider upgrading!")
                    ElseIf (DatabaseVersion = FrontEndDatabaseVersion.NoMDT) Then
                        Log("No MDT Database found. Please select the correct Database, or create a new Database.")
                    Else
                        Log("Can't correctly evaluate database version. Please check database and run upgrade script again if executed previously.")
                    End If
                Else
                    Log("Please specifiy the MDT Database name.")
                End If
            Else
                Log("Please supply Username and Password or set to integrated security for authentication.")
            End If
        Else
            Log("Please specify a database server.")
        End If
    End Sub

    ''' <summary>
    ''' Builds a plain SqlClient string from the arguments and delegates to the SqlConnection
    ''' overload. The log line names the user but never the password. On any exception, the message
    ''' and up to two levels of inner exception are logged, and the result stays NoMDT.
    ''' </summary>
    Public Function GetDatabaseVersion(ByRef Log As Action(Of String), ByVal MDTDBServer As String, ByVal MDTDBName As String, ByVal MDTDBIntegratedSecurity As Boolean, ByVal MDTDBUsername As String, ByVal MDTDBPassword As String) As FrontEndDatabaseVersion
        Dim FrontEndDBVersion As FrontEndDatabaseVersion = 0

        Try


            Dim LogMsg As String = String.Format("Connecting to Database {0} on server {1} ", MDTDBName, MDTDBServer)

            If (MDTDBIntegratedSecurity) Then
                LogMsg = String.Format("{0} using application pool account.", LogMsg)
            Else
                LogMsg = String.Format("{0} with username {1}.", LogMsg, MDTDBUsername)
            End If

            Log(LogMsg)

            Dim SQLConnectionString As String = CreateConnectionString(MDTDBServer, MDTDBName, MDTDBIntegratedSecurity, MDTDBUsername, MDTDBPassword, ConnectionStringType.SQLConnection)
            Dim SQLConn As SqlConnection = New SqlConnection(SQLConnectionString)

            FrontEndDBVersion = GetDatabaseVersion(Log, SQLConn)

            SQLConn.Close()
        Catch ex As Exception
            Log(ex.Message)
            If (Not IsNothing(ex.InnerException)) Then
                Log(ex.InnerException.ToString())

                If (Not IsNothing(ex.InnerException.InnerException)) Then
                    Log(ex.InnerException.InnerException.ToString())

                End If
            End If
        End Try

        Return FrontEndDBVersion

    End Function

    ''' <summary>
    ''' Opens the connection if needed and reads the table list, ORing one flag per recognised table
    ''' name. Row order and repeated names do not change the result. The connection is left open for
    ''' the caller. An open failure lands in the Catch, which logs it and returns the flags gathered
    ''' so far, normally NoMDT.
    ''' </summary>
    Public Function GetDatabaseVersion(ByRef Log As Action(Of String), ByRef SQLConn As SqlConnection) As FrontEndDatabaseVersion
        Dim FrontEndDBVersion As FrontEndDatabaseVersion
        Dim Tables As DataTable
        Try
            If SQLConn.State <> ConnectionState.Open Then
                SQLConn.Open()
            End If

            If SQLConn.State = ConnectionState.Open Then

                Tables = SQLConn.GetSchema("Tables")

                If Not IsNothing(Tables) Then
                    If Tables.Rows.Count > 0 Then

                        For Each table As DataRow In Tables.Rows
                            ' Column 2 of the SqlClient Tables schema is TABLE_NAME; catalog and
                            ' schema are not compared, so a matching name in any schema counts.
                            Select Case table(2)
                                Case "ComputerIdentity", "MakeModelIdentity", "LocationIdentity", "RoleIdentity"
                                    FrontEndDBVersion = FrontEndDBVersion Or FrontEndDatabaseVersion.MDT2008
                                Case "Descriptions"
                                    FrontEndDBVersion = FrontEndDBVersion Or FrontEndDatabaseVersion.MDT2010
                                Case "Groups", "Categories", "AccessRoles", "Lists"
                                    FrontEndDBVersion = FrontEndDBVersion Or FrontEndDatabaseVersion.MDT2012
                                Case "LocationIdentity_ADSite", "SCCMSite"
                                    FrontEndDBVersion = FrontEndDBVersion Or FrontEndDatabaseVersion.FrontEndVersion2Beta1
                            End Select
                        Next
                    End If
                End If
            Else
                Log("Unable to connect to the specified database.")
            End If

        Catch ex As Exception
            Log(ex.Message)
            If (Not IsNothing(ex.InnerException)) Then
                Log(ex.InnerException.ToString())

                If (Not IsNothing(ex.InnerException.InnerException)) Then
                    Log(ex.InnerException.InnerException.ToString())

                End If
            End If
        End Try

        Return FrontEndDBVersion
    End Function

    ''' <summary>
    ''' Optional DPAPI entropy; EncryptString and DecryptString must use the same bytes or Unprotect
    ''' fails.
    ''' </summary>
    Private entropy As Byte() = Encoding.Unicode.GetBytes("Salt Is Not A Password")

    ''' <summary>
    ''' Protects the UTF-16 bytes of the secure text with DPAPI under the current Windows user and
    ''' returns Base64, so only code running as that user can decrypt it. On the way, the plain text
    ''' passes through an ordinary managed string.
    ''' </summary>
    Public Function EncryptString(ByVal input As SecureString) As String
        Dim encryptedData As Byte() = ProtectedData.Protect(Encoding.Unicode.GetBytes(ToInsecureString(input)), entropy, DataProtectionScope.CurrentUser)
        Return Convert.ToBase64String(encryptedData)
    End Function

    ''' <summary>
    ''' Reverses EncryptString. A null input, bad Base64, data from another user or altered data all
    ''' throw and yield an empty SecureString; this fallback is writable, while a successful result
    ''' is read-only.
    ''' </summary>
    Public Function DecryptString(ByVal encryptedData As String) As SecureString
        Dim decryptedData As Byte()
        Dim output As SecureString

        Try
            decryptedData = ProtectedData.Unprotect(Convert.FromBase64String(encryptedData), entropy, DataProtectionScope.CurrentUser)
            output = ToSecureString(Encoding.Unicode.GetString(decryptedData))
        Catch
            output = New SecureString()
        End Try

        Return output

    End Function

    ''' <summary>
    ''' Copies each character into a new SecureString and makes it read-only, so callers cannot
    ''' append to it. A null input throws when it is enumerated.
    ''' </summary>
    Public Function ToSecureString(ByVal input As String) As SecureString
        Dim secure As New SecureString()
        For Each ch As Char In input
            secure.AppendChar(ch)
        Next
        secure.MakeReadOnly()
        Return secure
    End Function

    ''' <summary>
    ''' Copies the SecureString into an unmanaged BSTR and then into a managed string. Finally
    ''' zeroes and frees the BSTR even if the copy fails, but the returned string stays in ordinary
    ''' memory.
    ''' </summary>
    Public Function ToInsecureString(ByVal input As SecureString) As String
        Dim returnValue As String = String.Empty
        Dim ptr As IntPtr = Marshal.SecureStringToBSTR(input)
        Try
            returnValue = Marshal.PtrToStringBSTR(ptr)
        Finally
            Marshal.ZeroFreeBSTR(ptr)
        End Try
        Return returnValue
    End Function

End Module
