' Connects to a Configuration Manager SMS provider over WMI and keeps the connection's site
' details for the rest of the library. Connect strips backslashes from the server name and copies
' the caller's Context into the connection options. It then either finds the provider namespace
' through SMS_ProviderLocation or builds root\sms\site_<code> directly, and connects. After a
' successful connect it reads site code, server and site name from SMS_Site or SMS_Identification,
' reads the provider version, and acquires a site control file session handle that is added to
' Context for later queries. ExecuteQuery, GetInstance and RefreshScf work against the
' _ManagementScope that Connect replaces. _NamedValueDictionary carries ConnectedSiteCode and
' other values between these methods.
Imports System.ComponentModel
Imports SelraVik.WMI
Imports System.Management
Imports System.Runtime.InteropServices

''' <summary>
''' Class ConnectionManager.
''' </summary>
Public Class ConnectionManager
    Inherits ConnectionManagerBase

    ''' <summary>
    ''' Handle returned by SMS_SiteControlFile.GetSessionHandle; it is also stored in Context under
    ''' SessionHandle, so later queries and the connection options carry it.
    ''' </summary>
    Private _sciSessionHandle As String

    ''' <summary>
    ''' Starts as the name given to Connect without backslashes, and is replaced by the site server
    ''' name that CollectServerinformation reads when the two differ.
    ''' </summary>
    Private _ServerName As String
    ''' <summary>
    ''' Set only at the end of Connect when no exception was thrown, from the scope's IsConnected; a
    ''' throwing Connect leaves the previous value.
    ''' </summary>
    Private _Connected As Boolean

    ''' <summary>
    ''' Holds the caller's site code, the one found in SMS_ProviderLocation, or the one
    ''' CollectServerinformation reads afterwards; Connect rejects any value that is not exactly
    ''' three characters.
    ''' </summary>
    Private _SiteCode As String
    Private _SiteName As String

    Private _Domain As String
    Private _SQLServer As String
    Private _SQLDatabase As String

    Private _Sites As IEnumerable(Of SMS_Site)

    ''' <summary>
    ''' Provider VersionString from GetProviderVersion; its third dot-separated part is also stored
    ''' as BuildNumber.
    ''' </summary>
    Private _Version As String

    ''' <summary>
    ''' Gets the name of the server.
    ''' </summary>
    ''' <value>The name of the server.</value>
    Public ReadOnly Property ServerName As String
        Get
            ' After a successful Connect this may be the server name reported by the site rather
            ' than the one passed in.
            Return _ServerName
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether this instance is connected.
    ''' </summary>
    ''' <value><c>true</c> if this instance is connected; otherwise, <c>false</c>.</value>
    Public ReadOnly Property Connected As Boolean
        Get
            Return _Connected
        End Get
    End Property

    ''' <summary>
    ''' Gets the site code.
    ''' </summary>
    ''' <value>The site code.</value>
    Public ReadOnly Property SiteCode As String
        Get
            ' Three characters after a successful Connect; it may differ from the code passed in
            ' once the provider's site has been read.
            Return _SiteCode
        End Get
    End Property

    ''' <summary>
    ''' Gets the name of the site.
    ''' </summary>
    ''' <value>The name of the site.</value>
    Public ReadOnly Property SiteName As String
        Get
            Return _SiteName
        End Get
    End Property

    ''' <summary>
    ''' Gets the domain.
    ''' </summary>
    ''' <value>The domain.</value>
    Public ReadOnly Property Domain As String
        Get
            Return _Domain
        End Get
    End Property

    ''' <summary>
    ''' Gets the SQL server.
    ''' </summary>
    ''' <value>The SQL server.</value>
    Public ReadOnly Property SQLServer As String
        Get
            Return _SQLServer
        End Get
    End Property

    ''' <summary>
    ''' Gets the SQL database.
    ''' </summary>
    ''' <value>The SQL database.</value>
    Public ReadOnly Property SQLDatabase As String
        Get
            Return _SQLDatabase
        End Get
    End Property


    ''' <summary>
    ''' Gets the version.
    ''' </summary>
    ''' <value>The version.</value>
    Public ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    ''' <summary>
    ''' Connects to a server and SiteCode.
    ''' </summary>
    ''' <param name="Servername">The name of the server.</param>
    ''' <param name="SiteCode">The site code.</param>
    ''' <param name="Username">The username (unused).</param>
    ''' <param name="Password">The password (unused).</param>
    ''' <returns><c>true</c> when connected, <c>false</c> otherwise.</returns>
    ''' <exception cref="System.ArgumentNullException">Servername</exception>
    ''' <exception cref="System.ArgumentException">SiteCode, ServerName</exception>
    Public Function Connect(ByVal Servername As String, Optional ByVal SiteCode As String = "", Optional ByVal Username As String = "", Optional ByVal Password As String = "") As Boolean
        _Logger.Debug("Called Connect for Server {0}.", Servername)

        Dim result As Boolean = False

        If String.IsNullOrEmpty(Servername) Then
            _Logger.Error("No Servername supplied.")

            Throw New ArgumentNullException("Servername")
        End If

        ' Removes every backslash, so a UNC-style name such as \\srv01 becomes srv01 before it is
        ' used as ManagementPath.Server.
        _ServerName = Servername.Replace("\", String.Empty)

        'Verify Context
        VerifyContext()

        ' PacketPrivacy makes WMI encrypt each packet; it is set on the shared _ConnectionOptions,
        ' so both the root\sms scope and the site scope below use it.
        _ConnectionOptions.Authentication = AuthenticationLevel.PacketPrivacy
        _Logger.Debug("Set authentication to {0}.", _ConnectionOptions.Authentication.ToString)

        Try
            Dim path As New ManagementPath
            path.Server = _ServerName


            ' Without a site code the provider is discovered: a first scope on root\sms is queried
            ' for the provider of the local site, and that provider's namespace replaces the path.
            If String.IsNullOrEmpty(SiteCode) Then
                _Logger.Debug("Connecting to SMS root.")
                path.NamespacePath = "root\sms"
                _Logger.Debug("Set path to {0}.", path.ToString)

                ' Pruefung, ob Site-System Provider ist. Bei Sites, die kein Provider sein, CM_xxx abholen
                ' Get SMS_ProviderLocation                    
                _Logger.Debug("Get SMS_ProviderLocation")
                ' Temporary scope used only for the discovery query; it is replaced once the site
                ' namespace is known.
                _ManagementScope = New ManagementScope(path, _ConnectionOptions)

                Dim Query As String
                Dim moSearcher As ManagementObjectSearcher
                Dim moCollection As ManagementObjectCollection
                Query = "SELECT * FROM SMS_ProviderLocation WHERE ProviderForLocalSite='TRUE'"
                _Logger.Debug("Executing query: {0}.", Query)

                ' Abfrage durchfuehren
                moSearcher = New ManagementObjectSearcher(_ManagementScope, New ObjectQuery(Query))
                Dim found As Boolean

                moCollection = moSearcher.Get

                found = False

                Try
                    'Enumerate the resulting objects
                    _Logger.Debug("Enumerating results.")

                    ' Only the first matching provider is used, because Exit For stops after it;
                    ' with several rows, the order WMI returns them in decides.
                    For Each objMC As ManagementObject In moCollection
                        _Logger.Debug("Found SMS_ProviderLocation for Site {0}.", objMC("SiteCode").ToString)

                        path.NamespacePath = objMC("NamespacePath").ToString

                        ' ProviderLocation keeps the whole WMI object and ProviderMachineName
                        ' keeps its Machine property, both for other users of
                        ' _NamedValueDictionary.
                        _NamedValueDictionary("ProviderLocation") = objMC
                        _NamedValueDictionary("ProviderMachineName") = objMC("Machine")
                        _SiteCode = objMC("SiteCode").ToString

                        _Logger.Debug("Set path to {0}.", path.ToString)

                        found = True
                        Exit For
                    Next
                Catch ex As ManagementException
                    Throw
                Catch ex As Exception
                    Throw
                Finally
                    ' Runs on success and on error, so the searcher and collection are released
                    ' before an exception leaves Connect or before the not-found check below
                    ' throws.
                    If moCollection IsNot Nothing Then
                        moCollection.Dispose()
                    End If

                    If moSearcher IsNot Nothing Then
                        moSearcher.Dispose()
                    End If
                End Try


                ' No provider row is reported as ArgumentException naming ServerName; the outer
                ' handler logs it and rethrows it.
                If Not found Then
                    _Logger.Error("Unable to get SMS_ProviderLocation from Server {0}.", _ServerName)
                    Throw New ArgumentException("ServerName")
                End If
            Else
                _Logger.Debug("SiteCode = {0}", SiteCode)

                ' With a site code the namespace is built directly, e.g. SiteCode XYZ gives
                ' root\sms\site_XYZ; whether that namespace exists is only seen when the scope
                ' connects.
                path.NamespacePath = "root\sms\site_" & SiteCode
                _Logger.Debug("Set path to {0}.", path.ToString)

                _SiteCode = SiteCode
            End If

            ' Applies to both branches: a code found in SMS_ProviderLocation or passed in must be
            ' three characters, e.g. AB or ABCD throws ArgumentException before the site scope is
            ' connected.
            If String.IsNullOrEmpty(_SiteCode) OrElse _SiteCode.Length <> 3 Then
                _Logger.Error("Invalid SiteCode.")

                Throw New ArgumentException("SiteCode")
            End If

            _Logger.Debug("Connecting to ConfigMgr namespace.")

            _ManagementScope = New ManagementScope(path, _ConnectionOptions)
            ' Connection holds the full path text, e.g. \\srv01\root\sms\site_XYZ; a trailing
            ' backslash is trimmed below, so the stored string never ends with one.
            _NamedValueDictionary("Connection") = path.Path

            If _NamedValueDictionary("Connection").ToString.EndsWith("\", StringComparison.OrdinalIgnoreCase) Then
                Dim value As String = _NamedValueDictionary("Connection").ToString
                _NamedValueDictionary("Connection") = value.Remove(value.Length - 1)
            End If

            _Logger.Debug("Current namespace = {0}.", _ManagementScope.Path)

            ' Opens the WMI connection now, so access or namespace errors surface here rather than
            ' at the first query; the handlers below log them and rethrow them.
            _ManagementScope.Connect()
            result = _ManagementScope.IsConnected
        Catch ex As UnauthorizedAccessException
            _Logger.ErrorException("Access is denied.", ex)

            Throw
        Catch ex As Exception
            _Logger.ErrorException("Exception on connect", ex)

            Throw
        End Try

        ' Reached only when no exception occurred. A failed connect that throws leaves
        ' _Connected at its previous value. Once connected, the site information, provider
        ' version and site control file session are collected.
        _Connected = result

        If result Then
            _Logger.Debug("Successfully connected to ConfigMgr Namespace.")
            ' Order matters: CollectServerinformation may replace _SiteCode with the site reported
            ' by SMS_Site and stores ConnectedSiteCode, which RefreshScf needs later; the session
            ' handle is then created for that code.
            CollectServerinformation()
            GetProviderVersion()
            CreateScfSessionHandle(_SiteCode)
        Else
            _Logger.Error("Unable to connect to ConfigMgr Namespace.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Executes the query.
    ''' </summary>
    ''' <param name="query">The query.</param>
    ''' <returns>ManagementObjectCollection.</returns>
    Public Function ExecuteQuery(ByVal query As String) As ManagementObjectCollection
        ' Stays Nothing when a ManagementException, COMException or InvalidCastException is caught
        ' below, so callers then receive Nothing instead of an exception; other exception types
        ' propagate.
        Dim result As ManagementObjectCollection
        Dim searcher As ManagementObjectSearcher

        Try
            Dim qry As New ObjectQuery(query)

            ' Check for a nonempty context.
            Dim c As ManagementNamedValueCollection

            ' Each Context entry becomes a WMI named value, e.g. SessionHandle after
            ' CreateScfSessionHandle has run; a missing or empty Context sends no context.
            If Me.Context IsNot Nothing AndAlso Me.Context.Count > 0 Then
                c = New ManagementNamedValueCollection

                For Each context As KeyValuePair(Of String, Object) In Me.Context
                    c.Add(context.Key, context.Value)
                Next
            Else
                c = Nothing
            End If


            ' Now create an EnumerationOptions object that includes
            ' the context and any other optional enumeration flags.
            _Logger.Debug("Preparing query options.")

            Dim enumOptions As EnumerationOptions = New EnumerationOptions()
            enumOptions.Context = c
            ' A non-rewindable collection can be enumerated only once, and ReturnImmediately lets
            ' Get return before results arrive, so rows are fetched as the caller iterates.
            enumOptions.Rewindable = False
            enumOptions.ReturnImmediately = True
            ' EnsureLocatable asks WMI to fill system properties such as __PATH and __RELPATH on
            ' each returned object.
            enumOptions.EnsureLocatable = True

            _Logger.Trace("Set Rewindable to {0}.", enumOptions.Rewindable.ToString)
            _Logger.Trace("Set ReturnImmediately to {0}.", enumOptions.ReturnImmediately.ToString)
            _Logger.Trace("Set EnsureLocatable to {0}.", enumOptions.EnsureLocatable.ToString)
            _Logger.Trace("Set BlockSize to {0}.", enumOptions.BlockSize.ToString)
            Dim startTime As DateTime = DateTime.Now

            Try
                ' Perform the query
                _Logger.Debug("Executing query: {0}", qry.QueryString)
                searcher = New ManagementObjectSearcher(_ManagementScope, qry, enumOptions)
                result = searcher.Get()

            Finally
                If Not IsNothing(searcher) Then
                    ' Dispose of the search object
                    searcher.Dispose()

                    ' Because Get returns immediately, this time covers starting the query, not
                    ' reading its rows; milliseconds are divided by 1000, e.g. 250 ms logs 0.25.
                    Dim duration As TimeSpan = DateTime.Now - startTime
                    _Logger.Debug("Query Execution took {0} seconds.", duration.TotalMilliseconds / 1000)
                End If

            End Try

        Catch ex As ManagementException
            ' Only this case is logged; the COM and cast cases below are dropped without a log
            ' entry.
            _Logger.ErrorException("Exception on ExecuteQuery", ex)
            'Do nothing
        Catch ex As COMException
            'Do nothing
        Catch ex As InvalidCastException
            'Do nothing
        Finally
            Try
            Catch ex As ArgumentOutOfRangeException
                'Do nothing
            End Try

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Creates the SCF session handle.
    ''' </summary>
    ''' <param name="siteCode">The site code.</param>
    Private Sub CreateScfSessionHandle(ByVal siteCode As String)
        ' Calls the static GetSessionHandle method of SMS_SiteControlFile. A ReturnValue of 0
        ' counts as success; a Nothing result or any other value only logs an error and leaves the
        ' existing handle and Context unchanged.
        Dim inParams As ManagementBaseObject = Nothing

        Try
            inParams = ExecuteMethod("SMS_SiteControlFile", "GetSessionHandle", Nothing, String.Empty)

            If inParams IsNot Nothing AndAlso inParams("ReturnValue") = 0 Then
                _sciSessionHandle = inParams("SessionHandle")

                ' Disposed and cleared here so the Finally block does not dispose the same object
                ' a second time.
                inParams.Dispose()
                inParams = Nothing

                _Logger.Info("SCF session handle {0} successfully aquired", _sciSessionHandle)

                ' Context is created when absent so the handle can be stored; entries already
                ' there are kept and copied along with it.
                If Me.Context Is Nothing Then
                    Me.Context = New Dictionary(Of String, Object)
                End If

                Me.Context("SessionHandle") = _sciSessionHandle

                Dim newContext As New ManagementNamedValueCollection
                For Each context As KeyValuePair(Of String, Object) In Me.Context
                    newContext.Add(context.Key, context.Value)
                Next

                ' The connection options get the full context, including SessionHandle, for any
                ' scope built from these options afterwards.
                _ConnectionOptions.Context = newContext

                ' With a site code, the site control file is refreshed at once through
                ' SMS_SiteControlFile.RefreshScf; a failure here is logged but not thrown.
                If Not String.IsNullOrEmpty(siteCode) Then

                    Dim parameters As New Dictionary(Of String, Object)
                    parameters("SiteCode") = siteCode

                    Using inParams1 As ManagementBaseObject = ExecuteMethod("SMS_SiteControlFile", "RefreshScf", parameters, String.Empty)


                        If inParams1 IsNot Nothing AndAlso inParams1("ReturnValue") = 0 Then
                            _Logger.Info("Refresh of SCF successful")
                        Else
                            _Logger.Error("Refresh of SCF failed")
                        End If
                    End Using
                End If
            Else
                _Logger.Error("Failed to acquire SCF session handle")
            End If
        Finally
            If inParams IsNot Nothing Then
                inParams.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the site control file.
    ''' </summary>
    ''' <param name="managementObject">The management object.</param>
    ''' <exception cref="System.ArgumentNullException">managementObject</exception>
    Private Sub RefreshSiteControlFile(ByVal managementObject As ManagementBaseObject)

        ' Refreshes the SCF for the site named in an object's SiteCode, but only when the object's
        ' __CLASS is a site control class. An object without a readable SiteCode ends the method
        ' quietly, as does a ManagementException from reading __CLASS or from the refresh.
        If managementObject Is Nothing Then
            Throw New ArgumentNullException("managementObject")
        End If

        Try

            If UtilityClass.IsSiteControlClass(managementObject("__CLASS").ToString) Then
                Dim siteCode As String

                Try
                    siteCode = managementObject("SiteCode").ToString
                    _Logger.Debug("Found Site code '{0}' for RefreshScf", siteCode)

                Catch ex As Exception
                    'ignore
                    Return
                End Try

                RefreshScf(siteCode)
                Return

            End If

        Catch ex As ManagementException
            'ignore
        End Try

    End Sub


    ''' <summary>
    ''' Asks the provider to reload the site control file for one site; a Nothing result or a
    ''' nonzero ReturnValue is not reported. An exception whose inner ManagementException carries
    ''' SMS_ExtendedStatus code &amp;H81075000 is handled by acquiring a new handle for
    ''' ConnectedSiteCode, which replaces the siteCode argument, and any other exception is
    ''' rethrown.
    ''' </summary>
    Public Sub RefreshScf(ByVal siteCode As String)

        Try
            Dim parameters As New Dictionary(Of String, Object)
            parameters("SiteCode") = siteCode

            Dim inParams As ManagementBaseObject = ExecuteMethod("SMS_SiteControlFile", "RefreshScf", parameters, String.Empty)

            If Not inParams Is Nothing AndAlso inParams("ReturnValue") = 0 Then
                Return
            End If
        Catch ex As Exception

            If Not ex.InnerException Is Nothing Then
                Dim innerException = TryCast(ex.InnerException, ManagementException)

                ' The status object's ClassPath must equal SMS_ExtendedStatus, ignoring case, and
                ' its ErrorCode is converted to UInteger to compare with the unsigned literal.
                If Not innerException Is Nothing AndAlso String.Equals(innerException.ErrorInformation.ClassPath.ToString(), "SMS_ExtendedStatus", StringComparison.OrdinalIgnoreCase) AndAlso CType(innerException.ErrorInformation.GetPropertyValue("ErrorCode"), UInteger) = &H81075000UI Then

                    'MP instance has reloaded and we need to aquire a session handle
                    Try
                        ' ConnectedSiteCode is stored by CollectServerinformation during Connect;
                        ' TryCast yields Nothing if the stored value is not a String.
                        siteCode = TryCast(_NamedValueDictionary("ConnectedSiteCode"), String)
                    Catch ex1 As KeyNotFoundException
                        Throw
                    End Try

                    ' CreateScfSessionHandle also refreshes the SCF for this site code, so the
                    ' method returns without calling RefreshScf again.
                    CreateScfSessionHandle(siteCode)

                    Return
                End If
            End If

            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Gets the instance.
    ''' </summary>
    ''' <param name="objectPath">The object path.</param>
    ''' <returns>ManagementObject.</returns>
    ''' <exception cref="System.ArgumentNullException">objectPath</exception>
    Public Function GetInstance(ByVal objectPath As String) As ManagementObject
        If String.IsNullOrEmpty(objectPath) Then
            Throw New ArgumentNullException("objectPath")
        End If

        Try
            ' Site control classes get an SCF refresh before the read, using the SiteCode in the
            ' object path when present and ConnectedSiteCode otherwise, and another refresh after
            ' the read based on the returned object.
            Dim isSiteControlClass As Boolean = UtilityClass.IsSiteControlClass(objectPath)

            'Take care of old sites
            If isSiteControlClass Then
                Dim pos As Integer = objectPath.IndexOf("SiteCode=", StringComparison.OrdinalIgnoreCase)

                If pos < 0 Then
                    RefreshScf(TryCast(_NamedValueDictionary("ConnectedSiteCode"), String))
                Else
                    ' Takes three characters starting one past SiteCode=, which skips the opening
                    ' quote: for SMS_SCI_Component.SiteCode="XYZ", pos points at S, pos+9+1 is X,
                    ' giving XYZ.
                    RefreshScf(objectPath.Substring(pos + "SiteCode=".Length + 1, 3))
                End If
            End If

            Dim mgmtObj As ManagementObject = MyBase.GetInstance(objectPath)

            If isSiteControlClass Then
                RefreshSiteControlFile(mgmtObj)
            End If

            ' Returned only on success; the three caught exception types make the function return
            ' Nothing, while ArgumentNullException for an empty path is thrown before the Try.
            Return mgmtObj

        Catch ex As ManagementException
            'Do nothing
        Catch ex As COMException
            'Do nothing
        Catch ex As InvalidCastException
            'Do nothing
        End Try
    End Function


    ''' <summary>
    ''' Verifies the context.
    ''' </summary>
    Private Sub VerifyContext()

        ' Check for a nonempty context.
        Dim c As ManagementNamedValueCollection

        ' Only a nonempty Context replaces _ConnectionOptions.Context; with a missing or empty
        ' Context the options keep whatever context they already had.
        If Me.Context IsNot Nothing AndAlso Me.Context.Count > 0 Then
            _Logger.Debug("Creating new context for ConnectionOptions.")
            c = New ManagementNamedValueCollection

            For Each context As KeyValuePair(Of String, Object) In Me.Context
                _Logger.Debug("Adding {0} with value {1}.", context.Key, context.Value.ToString)
                c.Add(context.Key, context.Value)
            Next

            _ConnectionOptions.Context = c
        End If
    End Sub


    ''' <summary>
    ''' Get-ProviderNamespace
    ''' </summary>
    ''' <param name="Servername">The name of the server.</param>
    ''' <returns><c>true</c> if successful, <c>false</c> otherwise.</returns>
    ''' <remarks>
    ''' No need to implement yet
    ''' </remarks>
    Private Function GetProviderNamespace(ByVal Servername As String) As Boolean
        ' Repeats the SMS_ProviderLocation discovery from Connect. It replaces _ManagementScope
        ' with a root\sms scope, stores ProviderLocation, ProviderMachineName and _SiteCode for
        ' the first provider row, and catches query and enumeration errors.
        Dim success As Boolean = False
        ' Set path to root\sms

        Dim path As New ManagementPath
        path.Server = Servername
        path.NamespacePath = "root\sms"

        _Logger.Debug("Set path to {0}.", path.ToString)

        Try
            _Logger.Debug("Get SMS_ProviderLocation")
            _ManagementScope = New ManagementScope(path, _ConnectionOptions)

            Dim Query As String
            Dim moSearcher As ManagementObjectSearcher
            Dim moCollection As ManagementObjectCollection
            Query = "SELECT * FROM SMS_ProviderLocation WHERE ProviderForLocalSite='TRUE'"
            _Logger.Debug("Executing query: {0}.", Query)

            moSearcher = New ManagementObjectSearcher(_ManagementScope, New ObjectQuery(Query))
            moCollection = moSearcher.Get

            Try
                'Enumerate the resulting objects
                _Logger.Debug("Enumerating results.")

                For Each objMC As ManagementObject In moCollection
                    _Logger.Debug("Found SMS_ProviderLocation")

                    path.Path = objMC("NamespacePath").ToString

                    _NamedValueDictionary("ProviderLocation") = objMC
                    _NamedValueDictionary("ProviderMachineName") = objMC("Machine")
                    _SiteCode = objMC("SiteCode").ToString

                    _Logger.Debug("Set path to {0}.", path.ToString)

                    success = True
                    Exit For
                Next

            Catch ex As ManagementException
                ' Do nothing yet
            Catch ex As Exception
                'Do nothing yet
            Finally
                If moCollection IsNot Nothing Then
                    moCollection.Dispose()
                End If

                If moSearcher IsNot Nothing Then
                    moSearcher.Dispose()
                End If
            End Try

        Catch ex As ManagementException
            'Do nothing yet
        Catch ex As Exception
            'Do nothing yet
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Gets the provider version.
    ''' </summary>
    ''' <returns><c>true</c> if successful, <c>false</c> otherwise.</returns>
    Private Function GetProviderVersion() As Boolean

        ' Calls the static GetProviderVersion method of SMS_Identification; the Using block
        ' disposes the result on every path, including the Return inside it.
        Using managementObject As ManagementBaseObject = ExecuteMethod("SMS_Identification", "GetProviderVersion", Nothing, String.Empty)
            Dim success As Boolean = False

            If managementObject IsNot Nothing AndAlso managementObject("ReturnValue") = 0 Then
                _NamedValueDictionary("ConnectedServerVersion") = managementObject("VersionString")
                _Version = _NamedValueDictionary("ConnectedServerVersion").ToString
                success = True

                Dim serverVersionString As String = managementObject("VersionString").ToString()
                Dim serverVersion As String() = serverVersionString.Split(New Char() {"."c})
                Dim buildNumber As Integer = 0


                Try
                    buildNumber = Convert.ToInt32(serverVersion(2))
                    _NamedValueDictionary("BuildNumber") = buildNumber

                Catch ex As FormatException
                    _Logger.InfoException("Exception converting server version", ex)

                End Try
            End If

            Return success
        End Using

    End Function

    ''' <summary>
    ''' Collects the serverinformation.
    ''' </summary>
    ''' <returns><c>true</c> if successful, <c>false</c> otherwise.</returns>
    Private Function CollectServerinformation() As Boolean
        Dim success As Boolean = False

        _Logger.Debug("Get Site information from SMS_Site class")

        ' Selects SMS_Site rows with an empty ReportingSiteCode and reads only the first row.
        Using objMCc As ManagementObjectCollection = ExecuteQuery("SELECT * FROM SMS_Site WHERE ReportingSiteCode = ''")

            For Each managementObject As ManagementBaseObject In objMCc
                ' ConnectedSiteCode, ServerName and SiteName are stored for other methods;
                ' ConnectedSiteCode is what RefreshScf and GetInstance fall back to.
                _NamedValueDictionary("ConnectedSiteCode") = managementObject("SiteCode")
                _NamedValueDictionary("ServerName") = managementObject("ServerName")
                _NamedValueDictionary("SiteName") = managementObject("SiteName")

                _Logger.Debug("Found site system '{0}'", managementObject("SiteCode"))
                _Logger.Debug("__RELPATH: '{0}'", If(managementObject("__RELPATH") IsNot Nothing, managementObject("__RELPATH"), String.Empty))

                ' The provider's values win over what Connect was given, e.g. a server name passed
                ' to Connect is replaced by the ServerName the site reports.
                If _SiteCode <> _NamedValueDictionary("ConnectedSiteCode").ToString Then
                    _SiteCode = _NamedValueDictionary("ConnectedSiteCode").ToString

                    _Logger.Debug("Setting Connected SiteCode to {0}.", _SiteCode)
                End If

                If _ServerName <> _NamedValueDictionary("ServerName").ToString Then
                    _ServerName = _NamedValueDictionary("ServerName").ToString

                    _Logger.Debug("Setting ServerName to {0}.", _ServerName)
                End If

                _SiteName = managementObject("SiteName").ToString

                success = True
                Exit For
            Next


            ' Fallback when SMS_Site returns no row: SMS_Identification supplies the same three
            ' values from ThisSiteCode, SMSSiteServer and ThisSiteName.
            If Not success Then
                _Logger.Debug("Unable to find values in SMS_Site. Get information from SMS_Identification class.")

                Using objMCc1 As ManagementObjectCollection = ExecuteQuery("SELECT * FROM SMS_Identification")

                    For Each objMC As ManagementObject In objMCc1
                        _NamedValueDictionary("ConnectedSiteCode") = objMC("ThisSiteCode")
                        _NamedValueDictionary("ServerName") = objMC("SMSSiteServer")
                        _NamedValueDictionary("SiteName") = objMC("ThisSiteName")

                        _Logger.Debug("Found site system '{0}'", objMC("SiteCode"))
                        _Logger.Debug("__RELPATH: '{0}'", If(objMC("__RELPATH") IsNot Nothing, objMC("__RELPATH"), String.Empty))

                        _Logger.Debug(objMC.ToString)

                        If _SiteCode <> _NamedValueDictionary("ConnectedSiteCode").ToString Then
                            _SiteCode = _NamedValueDictionary("ConnectedSiteCode").ToString
                            _Logger.Debug("Setting Connected SiteCode to {0}.", _SiteCode)
                        End If

                        If _ServerName <> _NamedValueDictionary("ServerName").ToString Then
                            _ServerName = _NamedValueDictionary("ServerName").ToString
                            _Logger.Debug("Setting ServerName to {0}.", _ServerName)
                        End If

                        _SiteName = objMC("ThisSiteName").ToString
                        _Logger.Debug("Setting SiteName to {0}.", _SiteName)

                        success = True
                        objMC.Dispose()
                        Exit For
                    Next

                End Using
            End If
        End Using

        ' False only when neither query yields a row; Connect does not check this result.
        Return success
    End Function

End Class
