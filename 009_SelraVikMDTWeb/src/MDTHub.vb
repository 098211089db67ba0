Imports System.IO
Imports SignalR.Hubs

Imports SelraVik.AD
Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Web.Areas.Admin

''' <summary>
''' SignalR hub whose public methods are invoked from the admin pages. Each method reports progress
''' by calling client-side functions on Caller, such as setStatus, clearStatus, refreshGrid,
''' setEnhancedSecurity and saveChanges. Results go back only to the connection that made the call,
''' never as a return value.
''' </summary>
Public Class MDTHub
    Inherits Hub


#Region "SignalR calls"

    ''' <summary>
    ''' Imports the Active Directory sites of a domain into the site store through ADSiteService. An
    ''' empty Domain or Username falls back to the current domain and the application pool identity,
    ''' and only the status text reflects which case applies.
    ''' </summary>
    Public Sub getSites(Domain As String, Optional Username As String = "", Optional Password As String = "")
        Dim Msg As String

        ' String.IsNullOrEmpty treats Nothing and "" alike, so a client that omits the domain gets
        ' the "current domain" wording.
        If String.IsNullOrEmpty(Domain) Then
            Msg = "Connecting to current domain"
        Else
            Msg = "Connecting to domain " & Domain
        End If
        ' The two status fragments are joined, so Domain "corp" with no Username yields
        ' "Connecting to domain corp using application pool account."
        If String.IsNullOrEmpty(Username) Then
            Msg += " using application pool account."
        Else
            Msg += " using Username " & Username
        End If
        ' Sent before any connection attempt, so the client sees which account is used even if the
        ' controller constructor below throws.
        Caller.setStatus(Msg)

        Dim ADSiteInfos As List(Of SelraVik.AD.ADSiteInfo)
        Dim ADSiteDetails As ADSiteDetailsModel

        Try
            ' Username and Password are passed through unchanged, including the empty defaults;
            ' how the controller treats empty credentials is decided there.
            Dim ADS As New AD.Controller(Domain, Username, Password)
            Dim ADSiteSvc As New ADSiteService

            Caller.setStatus("Retreiving Active Directory Sites ...")

            ' Site enumeration happens once up front; the database work below iterates this list
            ' and does not query AD again.
            ADSiteInfos = ADS.GetSiteInfos

            Caller.setStatus("Updating Database ...")

            ' One UpdateADSite call per AD site, each with a fresh model, so no field values carry
            ' over from the previous site.
            For Each SiteInfo In ADSiteInfos
                ADSiteDetails = New ADSiteDetailsModel
                Caller.setStatus("Adding/Updating " & SiteInfo.Name)

                ADSiteDetails.SiteName = SiteInfo.Name
                ADSiteDetails.Location = SiteInfo.Location
                ADSiteDetails.Description = SiteInfo.Description
                ' Every imported site is written as visible; any Hide flag already stored for that
                ' site is overwritten by this call.
                ADSiteDetails.Hide = False
                ' Named as an add-or-update; the loop relies on it to handle both sites seen for
                ' the first time and sites already stored.
                ADSiteSvc.UpdateADSite(ADSiteDetails)

            Next

            Caller.setStatus("Refreshing Grid ...")

            ' refreshGrid is sent only after the loop completes; an exception in the middle skips
            ' it, so the client grid is not reloaded on failure.
            Caller.setStatus("Finished evaluation")
            Caller.refreshGrid()

        Catch ex As Exception
            ' The outer message is followed by at most two levels of InnerException text, each as
            ' its own status line; deeper causes are not reported.
            Caller.setStatus(ex.Message)
            If Not IsNothing(ex.InnerException) Then
                Caller.setStatus(ex.InnerException.ToString)
                If Not IsNothing(ex.InnerException.InnerException) Then
                    Caller.setStatus(ex.InnerException.InnerException.ToString)
                End If
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Discovers the Configuration Manager hierarchy reachable from one server over WMI and records
    ''' each site found through SCCMSiteService. The connected site becomes the default entry. When
    ''' it has no parent site, every other site matched by the reporting-code query is also
    ''' recorded, with Default cleared.
    ''' </summary>
    Public Sub discoverEnvironment(Servername As String, Optional Username As String = "", Optional Password As String = "")

        Dim SCCMSiteSvc As New SCCMSiteService


        ' Guard before any connection object is built; an empty server name only produces a prompt
        ' and ends the call.
        If String.IsNullOrEmpty(Servername) Then
            Caller.setStatus("Please enter a servername.")
            Exit Sub
        End If

        Try
            Dim Msg As String

            Msg = "Connecting to server " & Servername
            ' The same Username and Password are reused later for every site found in the
            ' hierarchy, not only for this first server.
            If Not String.IsNullOrEmpty(Username) Then
                Msg = String.Format(" {0} using Username {1}", Msg, Username)
            Else
                Msg = String.Format(" {0} using application pool account.", Msg)
            End If

            Caller.setStatus(Msg)
            Caller.setStatus("Please be patient, this could take up to a few minutes.")

            ' The empty second argument asks the connection manager to resolve the site code
            ' itself; SiteCode below is read from it once connected.
            Dim ConnMgr As New ConfigMgr.WMI.ConnectionManager
            ' Failures to connect are reported through Connected rather than an exception here;
            ' exceptions thrown inside still land in the Catch at the end.
            ConnMgr.Connect(Servername, "", Username, Password)
            If (Not ConnMgr.Connected) Then
                Caller.setStatus("Unable to connect to Server " & Servername)
                Exit Sub
            End If

            ' Connection established

            Caller.setStatus("Connected to server " & Servername)
            Caller.setStatus("Current SiteCode " & ConnMgr.SiteCode)

            ' Without a site code nothing can be looked up or stored, so the Else branch at the
            ' end reports it and exits without refreshing the grid.
            Dim SiteCode = ConnMgr.SiteCode
            If Not String.IsNullOrEmpty(SiteCode) Then

                Dim SCCMSiteDetails As SCCMSiteDetailsModel

                ' Get-or-create: a site code not yet stored is added first with only code and
                ' server name, so the later UpdateSCCMSite always targets an existing record.
                SCCMSiteDetails = SCCMSiteSvc.GetSCCMSite(ConnMgr.SiteCode)
                If IsNothing(SCCMSiteDetails) Then
                    SCCMSiteDetails = New SCCMSiteDetailsModel
                    SCCMSiteDetails.SiteCode = ConnMgr.SiteCode
                    SCCMSiteDetails.ServerName = ConnMgr.ServerName
                    SCCMSiteSvc.AddSCCMSite(SCCMSiteDetails)
                End If

                ' The server name is overwritten in memory when the connection reports a different
                ' name; it reaches storage only through the UpdateSCCMSite call further down.
                If SCCMSiteDetails.ServerName <> ConnMgr.ServerName Then
                    SCCMSiteDetails.ServerName = ConnMgr.ServerName
                End If

                Caller.setStatus("Getting Site information.")
                ' The site definition supplies database server, database name, site name and the
                ' property list that holds the provider version.
                Dim SiteDefinitionRepo = New ConfigMgr.WMI.SMS_SCI_SiteDefinitionRepository(ConnMgr)
                Dim SiteDefinition = SiteDefinitionRepo.GetBySite(SiteCode)
                If IsNothing(SiteDefinition) Then
                    Caller.setStatus("Unable to get Site Definition")
                Else

                    Caller.setStatus("Evaluation Site Definition.")
                    Caller.setStatus("Database Server: " & SiteDefinition.SQLServerName)
                    Caller.setStatus("Database Name: " & SiteDefinition.SQLDatabaseName)
                    ' Each field is overwritten when empty or different; since an equal value
                    ' would be written unchanged, the net effect is to always take the site
                    ' definition's value.
                    If String.IsNullOrEmpty(SCCMSiteDetails.DBServer) OrElse SCCMSiteDetails.DBServer <> SiteDefinition.SQLServerName Then
                        SCCMSiteDetails.DBServer = SiteDefinition.SQLServerName
                    End If
                    If String.IsNullOrEmpty(SCCMSiteDetails.DBName) OrElse SCCMSiteDetails.DBName <> SiteDefinition.SQLDatabaseName Then
                        SCCMSiteDetails.DBName = SiteDefinition.SQLDatabaseName
                    End If
                    If String.IsNullOrEmpty(SCCMSiteDetails.SiteName) OrElse SCCMSiteDetails.SiteName <> SiteDefinition.SiteName Then
                        SCCMSiteDetails.SiteName = SiteDefinition.SiteName
                    End If

                    ' Determine provider version
                    Dim Version As String = ""
                    ' Only the first property named "Full Version" is used; if none exists Version
                    ' stays "" and the stored ProviderVersion is set to empty.
                    For Each Prop In SiteDefinition.Props
                        If Prop.PropertyName = "Full Version" Then
                            Version = Prop.Value1
                            Caller.setStatus("Provider Version: " & Version)
                            Exit For
                        End If
                    Next
                    ' Because Version may be "", a site without the property has any earlier
                    ' ProviderVersion cleared.
                    If String.IsNullOrEmpty(SCCMSiteDetails.ProviderVersion) OrElse SCCMSiteDetails.ProviderVersion <> Version Then
                        SCCMSiteDetails.ProviderVersion = Version
                    End If

                    ' The server the user entered is marked as the default site; sites found in
                    ' the loop below are stored with Default = False.
                    SCCMSiteDetails.Default = True

                    Caller.setStatus("Storing information")
                    SCCMSiteSvc.UpdateSCCMSite(SCCMSiteDetails)

                    ' Site Info updated

                    If String.IsNullOrEmpty(SiteDefinition.ParentSiteCode) Then

                        ' If we are already on a primary site look for other primary sites as they will have the information of all children

                        Caller.setStatus("No ParentSiteCode found. Looking for other primaries")
                        ' Look for other primary sites with a reporting code
                        Dim SiteRepo = New ConfigMgr.WMI.SMS_SiteRepository(ConnMgr)
                        ' Finds other sites via a WMI filter on the SMS_Site class: sites with the
                        ' shown Type value and a non-empty reporting site code.
                        Dim SMSSites = SiteRepo.Find("Type=2 AND ReportingSitecode<>''")

                        ' Only the wording differs across the 0, 1 and many cases; with zero
                        ' matches the loop is skipped and the method goes straight to the grid
                        ' refresh.
                        If SMSSites.Count = 0 Then
                            Caller.setStatus("Found " & SMSSites.Count & " Primaries.")
                        Else
                            If SMSSites.Count = 1 Then
                                Caller.setStatus("Found 1 Primary.")
                            Else
                                Caller.setStatus("Found " & SMSSites.Count & " Primaries.")
                            End If

                            Caller.setStatus("Connecting to each Primary to gather more information")

                            ' Each site gets its own connection and its own lookup; a site that
                            ' cannot be reached is reported and skipped, and the loop goes on to
                            ' the next one.
                            For Each SMSSite In SMSSites
                                Dim ConnPrim As New ConfigMgr.WMI.ConnectionManager

                                Caller.setStatus("Connecting to Site " & SMSSite.SiteCode & " (" & SMSSite.ServerName & ")")
                                ' Unlike the first connect, the known site code is passed
                                ' explicitly together with the server name taken from the SMS_Site
                                ' row.
                                ConnPrim.Connect(SMSSite.ServerName, SMSSite.SiteCode, Username, Password)

                                If ConnPrim.Connected Then
                                    Caller.setStatus("Connected to site " & ConnPrim.SiteCode)
                                    Caller.setStatus("Getting Site information.")

                                    Dim SiteDefRepo = New ConfigMgr.WMI.SMS_SCI_SiteDefinitionRepository(ConnPrim)
                                    ' The definition is fetched before the store lookup, but it is
                                    ' checked only after the record has been found or added. A
                                    ' site without a definition still ends up stored with code and
                                    ' server name.
                                    Dim SiteDef = SiteDefRepo.GetBySite(ConnPrim.SiteCode)

                                    Dim SCCMSite As SCCMSiteDetailsModel
                                    ' Same get-or-create pattern as for the connected site, keyed
                                    ' on the site code reported by this connection.
                                    SCCMSite = SCCMSiteSvc.GetSCCMSite(ConnPrim.SiteCode)
                                    If IsNothing(SCCMSite) Then
                                        SCCMSite = New SCCMSiteDetailsModel
                                        SCCMSite.SiteCode = ConnPrim.SiteCode
                                        SCCMSite.ServerName = ConnPrim.ServerName
                                        SCCMSiteSvc.AddSCCMSite(SCCMSite)
                                    End If

                                    If SCCMSite.ServerName <> ConnPrim.ServerName Then
                                        SCCMSite.ServerName = ConnPrim.ServerName
                                    End If

                                    ' Field updates and UpdateSCCMSite run only when a definition
                                    ' was returned; otherwise the record keeps what AddSCCMSite or
                                    ' earlier runs wrote.
                                    If IsNothing(SiteDef) Then
                                        Caller.setStatus("Unable to get Site Definition")
                                    Else

                                        Caller.setStatus("Evaluation Site Definition.")
                                        Caller.setStatus("Database Server: " & SiteDef.SQLServerName)
                                        Caller.setStatus("Database Name: " & SiteDef.SQLDatabaseName)
                                        Caller.setStatus("Parent SiteCode: " & SiteDef.ParentSiteCode)
                                        If String.IsNullOrEmpty(SCCMSite.DBServer) OrElse SCCMSite.DBServer <> SiteDef.SQLServerName Then
                                            SCCMSite.DBServer = SiteDef.SQLServerName
                                        End If
                                        If String.IsNullOrEmpty(SCCMSite.DBName) OrElse SCCMSite.DBName <> SiteDef.SQLDatabaseName Then
                                            SCCMSite.DBName = SiteDef.SQLDatabaseName
                                        End If
                                        If String.IsNullOrEmpty(SCCMSite.SiteName) OrElse SCCMSite.SiteName <> SiteDef.SiteName Then
                                            SCCMSite.SiteName = SiteDef.SiteName
                                        End If

                                        ' Determine provider version
                                        Dim SiteVersion As String = ""
                                        For Each Prop In SiteDef.Props
                                            If Prop.PropertyName = "Full Version" Then
                                                SiteVersion = Prop.Value1
                                                Caller.setStatus("Provider Version: " & SiteVersion)
                                                Exit For
                                            End If
                                        Next
                                        If String.IsNullOrEmpty(SCCMSite.ProviderVersion) OrElse SCCMSite.ProviderVersion <> SiteVersion Then
                                            SCCMSite.ProviderVersion = SiteVersion
                                        End If


                                        ' Discovered sites are explicitly stored as non-default,
                                        ' so repeated discovery from the same server leaves one
                                        ' default entry from this run.
                                        SCCMSite.Default = False

                                        Caller.setStatus("Storing information")
                                        SCCMSiteSvc.UpdateSCCMSite(SCCMSite)
                                    End If
                                Else
                                    Caller.setStatus("Unable to connect to Site.")
                                End If

                            Next
                        End If
                    Else
                        ' Connect to parent Site
                        ' The parent site will provide the database to be used
                        Caller.setStatus("Parent Site: " & SiteDefinition.ParentSiteCode)
                        Caller.setStatus("Connecting to Parent Site")
                        Caller.setStatus("TODO ;-)")
                    End If
                End If
            Else
                Caller.setStatus("Unable to get SiteCode.")
                Exit Sub
            End If

            ' Reached after both the parent and no-parent branches, and after a missing site
            ' definition, so the client grid is refreshed in all those cases.
            Caller.setStatus("Refreshing Grid")
            Caller.setStatus("Finished evaluation")
            Caller.refreshGrid()

        Catch ex As Exception
            Caller.setStatus(ex.Message)
            If Not IsNothing(ex.InnerException) Then
                Caller.setStatus(ex.InnerException.ToString)
                If Not IsNothing(ex.InnerException.InnerException) Then
                    Caller.setStatus(ex.InnerException.InnerException.ToString)
                End If
            End If

        End Try
    End Sub

    Function getVersion(Version As String) As String

    End Function

    ''' <summary>
    ''' Evaluates the current Database created but any of the versions of the MDT Toolkit
    ''' </summary>
    ''' <param name="MDTDBServer"></param>
    ''' <param name="MDTDBName"></param>
    ''' <param name="MDTDBIntegratedSecurity"></param>
    ''' <param name="MDTDBUsername"></param>
    ''' <param name="MDTDBPassword"></param>
    ''' <remarks></remarks>
    Sub evaluateMDTDatabase(MDTDBServer As String, MDTDBName As String, MDTDBIntegratedSecurity As Boolean, MDTDBUsername As String, MDTDBPassword As String)
        ' Holds the flag combination returned by Utilities.GetDatabaseVersion; the branches below
        ' test individual bits with And.
        Dim Version As Utilities.FrontEndDatabaseVersion

        ' The status panel is cleared first, so only messages from this evaluation are shown.
        Caller.clearStatus()

        ' The checks run from the outside in: server, then credentials, then database name, each
        ' with its own message. Only the missing-server case also turns enhanced security off.
        If Not String.IsNullOrEmpty(MDTDBServer) Then
            ' With integrated security the username and password are ignored; otherwise both must
            ' be non-empty before any connection is attempted.
            If MDTDBIntegratedSecurity OrElse (Not String.IsNullOrEmpty(MDTDBUsername) AndAlso Not String.IsNullOrEmpty(MDTDBPassword)) Then
                If Not String.IsNullOrEmpty(MDTDBName) Then
                    Caller.setStatus(String.Format("Evaluating Database {0} on Server {1} ...", MDTDBName, MDTDBServer))
                    ' Status messages produced during detection are forwarded to the client
                    ' through the lambda as they occur.
                    Version = Utilities.GetDatabaseVersion(Sub(StatusMsg) Caller.setStatus(StatusMsg), MDTDBServer, MDTDBName, MDTDBIntegratedSecurity, MDTDBUsername, MDTDBPassword)

                    ' Tests run from the most to the fewest required flags, and each test needs
                    ' all of its bits. For example, MDT2008 + MDT2010 without MDT2012 fails the
                    ' first two tests and is reported as an MDT 2010 database.
                    If ((Version And (Utilities.FrontEndDatabaseVersion.MDT2008 Or Utilities.FrontEndDatabaseVersion.MDT2010 Or Utilities.FrontEndDatabaseVersion.MDT2012 Or Utilities.FrontEndDatabaseVersion.FrontEndVersion2Beta1) _
                               = (Utilities.FrontEndDatabaseVersion.MDT2008 Or Utilities.FrontEndDatabaseVersion.MDT2010 Or Utilities.FrontEndDatabaseVersion.MDT2012 Or Utilities.FrontEndDatabaseVersion.FrontEndVersion2Beta1))) Then
                        Caller.setStatus("Found <span class=""highlightversion"">MDT FrontEnd Version 2 Database</span>. As this is Beta code, please execute the " _
                                                 & "database upgrade script every time you download an updated version.")
                    ElseIf ((Version And (Utilities.FrontEndDatabaseVersion.MDT2008 Or Utilities.FrontEndDatabaseVersion.MDT2010 Or Utilities.FrontEndDatabaseVersion.MDT2012)) _
                            = (Utilities.FrontEndDatabaseVersion.MDT2008 Or Utilities.FrontEndDatabaseVersion.MDT2010 Or Utilities.FrontEndDatabaseVersion.MDT2012)) Then
                        Caller.setStatus("Found <span class=""highlightversion"">MDT FrontEnd Version 1 Database</span>. " _
                                                 & "Please upgrade the database to be used with this FrontEnd.")
                        Caller.setEnhancedSecurity(False)
                    ElseIf ((Version And (Utilities.FrontEndDatabaseVersion.MDT2008 Or Utilities.FrontEndDatabaseVersion.MDT2010)) _
                           = (Utilities.FrontEndDatabaseVersion.MDT2008 Or Utilities.FrontEndDatabaseVersion.MDT2010)) Then
                        Caller.setStatus("Found <span class=""highlightversion"">MDT 2010 Database</span>. " _
                                                 & "Please upgrade the Database to be used with this FrontEnd.")
                        Caller.setEnhancedSecurity(False)
                    ElseIf ((Version And Utilities.FrontEndDatabaseVersion.MDT2008) = Utilities.FrontEndDatabaseVersion.MDT2008) Then
                        Caller.setStatus("Found <span class=""highlightversion"">MDT 2008 Database</span>. " _
                                                 & "You really should consider upgrading!!!")
                        Caller.setEnhancedSecurity(False)
                    ElseIf Version = Utilities.FrontEndDatabaseVersion.NoMDT Then
                        Caller.setStatus("<span class=""highlightversion"">No MDT Database found</span>. Please select the correct Database, or create a new Database.")
                        Caller.setEnhancedSecurity(False)
                    Else
                        Caller.setStatus("<span class=""highlightversion"">Unable to evaluate database version</span>. " _
                                                 & "Please check database and run upgrade script again if executed previously.")
                        Caller.setEnhancedSecurity(False)
                    End If
                Else
                    Caller.setStatus("Please specifiy the MDT Database name.")
                End If
            Else
                Caller.setStatus("Please supply Username and Password or set to integrated security for authentication.")
            End If
        Else
            Caller.setStatus("Please specify a database server.")
            Caller.setEnhancedSecurity(False)
        End If

    End Sub

    ''' <summary>
    ''' Creates the named database if needed, brings the MDT schema to a known state and applies the
    ''' FrontEnd extension script. On success it tells the client to save. Validation and messages
    ''' mirror evaluateMDTDatabase.
    ''' </summary>
    Sub upgradeMDTDatabase(MDTDBServer As String, MDTDBName As String, MDTDBIntegratedSecurity As Boolean, MDTDBUsername As String, MDTDBPassword As String)
        Dim SQLConnStr As String
        Dim SQLConn As SqlClient.SqlConnection
        Dim SQLConnStrNoDB As String

        Dim DatabaseVersion As Utilities.FrontEndDatabaseVersion

        Caller.clearStatus()

        If Not String.IsNullOrEmpty(MDTDBServer) Then
            If MDTDBIntegratedSecurity OrElse (Not String.IsNullOrEmpty(MDTDBUsername) AndAlso Not String.IsNullOrEmpty(MDTDBPassword)) Then
                ' Two connection strings: one without a database, to list and create databases on
                ' the server, and one bound to MDTDBName for the scripts.
                SQLConnStrNoDB = Utilities.CreateConnectionString(MDTDBServer, "", MDTDBIntegratedSecurity, MDTDBUsername, MDTDBPassword, Utilities.ConnectionStringType.SQLConnection)
                SQLConnStr = Utilities.CreateConnectionString(MDTDBServer, MDTDBName, MDTDBIntegratedSecurity, MDTDBUsername, MDTDBPassword, Utilities.ConnectionStringType.SQLConnection)

                Try
                    ' Opens the server-level connection first, so that a missing database can be
                    ' created before the database-level connection is opened.
                    SQLConn = New SqlClient.SqlConnection(SQLConnStrNoDB)
                    SQLConn.Open()
                    If SQLConn.State = ConnectionState.Open Then

                        Dim Databases As System.Data.DataTable
                        ' SqlClient's "Databases" schema collection returns one row per database
                        ' with a database_name column; the match below ignores case.
                        Databases = SQLConn.GetSchema("Databases")
                        Dim DBExists As Boolean = False
                        If Not IsNothing(Databases) AndAlso Databases.Rows.Count > 0 Then
                            For Each db As DataRow In Databases.Rows
                                ' A case-insensitive match avoids running CREATE DATABASE for a
                                ' name that already exists with different casing.
                                If String.Equals(CStr(db("database_name")), MDTDBName, StringComparison.OrdinalIgnoreCase) Then
                                    DBExists = True
                                    Exit For
                                End If
                            Next
                        End If

                        If Not DBExists Then

                            ' Create database
                            Dim CreateDBCmd = SQLConn.CreateCommand
                            ' Bracket-quoting with doubled closing brackets keeps the name a
                            ' single identifier; for example, a]b becomes [a]]b].
                            CreateDBCmd.CommandText = "CREATE DATABASE [" & Replace(MDTDBName, "]", "]]") & "]"
                            CreateDBCmd.ExecuteNonQuery()

                        End If
                        ' The server-level connection is closed and replaced by one on the target
                        ' database; the code after the Try uses only this second connection.
                        SQLConn.Close()
                        SQLConn = New SqlClient.SqlConnection(SQLConnStr)
                        SQLConn.Open()

                    Else
                        Caller.setStatus("Unable to connect to specified Database server")
                        Caller.setEnhancedSecurity(False)
                    End If
                Catch ex As Exception
                    ' On any failure the connection is closed. The State check below then sends
                    ' the flow to the "Unable to connect" branch, so no scripts run.
                    If Not IsNothing(SQLConn) Then
                        SQLConn.Close()
                    End If
                    Caller.setStatus(ex.Message)
                    If Not IsNothing(ex.InnerException) Then
                        Caller.setStatus(ex.InnerException.ToString)
                        If Not IsNothing(ex.InnerException.InnerException) Then
                            Caller.setStatus(ex.InnerException.InnerException.ToString)
                        End If
                    End If
                End Try

                ' The version is detected again here, after any CREATE DATABASE, so a freshly
                ' created empty database is classified correctly.
                If Not IsNothing(SQLConn) AndAlso SQLConn.State = ConnectionState.Open Then
                    DatabaseVersion = Utilities.GetDatabaseVersion(Sub(StatusMsg) Caller.setStatus(StatusMsg), MDTDBServer, MDTDBName, MDTDBIntegratedSecurity, MDTDBUsername, MDTDBPassword)
                    Dim ScriptsOK As Boolean = True
                    ' Only the MDT2008 and MDT2010 bits decide the base script. For example,
                    ' neither bit gives a full create; MDT2008 alone gives an upgrade; MDT2010 set
                    ' runs no base script and goes straight to the extensions.
                    If (DatabaseVersion And (Utilities.FrontEndDatabaseVersion.MDT2008 Or Utilities.FrontEndDatabaseVersion.MDT2010)) = 0 Then
                        ' No database present
                        Caller.setStatus("Creating MDT Database")
                        ScriptsOK = ExecuteDatabaseScript("BDDAdminDB.sql", SQLConn)
                    ElseIf (DatabaseVersion And (Utilities.FrontEndDatabaseVersion.MDT2008 Or Utilities.FrontEndDatabaseVersion.MDT2010)) = Utilities.FrontEndDatabaseVersion.MDT2008 Then
                        'MDT 2008 Database present
                        Caller.setStatus("Upgrading MDT Database.")
                        ScriptsOK = ExecuteDatabaseScript("BDDAdminDB_Upgrade.sql", SQLConn)
                    End If

                    ' Apply FrontEnd extensions
                    If ScriptsOK Then
                        ' The extension script runs only if the base script, when one ran,
                        ' succeeded; ScriptsOK starts True for the no-base-script case.
                        Caller.setStatus("Adding FrontEnd extensions.")
                        ScriptsOK = ExecuteDatabaseScript("UpgradeMDTDB6.sql", SQLConn)
                    End If
                    ' Success turns enhanced security on for the client and triggers saveChanges;
                    ' any failure turns it off and nothing is saved.
                    If ScriptsOK Then
                        Caller.setStatus("Database has been created/updgraded. Please save your changes!")
                        Caller.setEnhancedSecurity(True)
                        Threading.Thread.Sleep(3000) ' Sleep for a small timeframe to avoid double screenupdate
                        Caller.setStatus("Changes will be saved now automatically.")
                        ' The client is asked to save only after the status message has been sent
                        ' and the delay has passed.
                        Caller.saveChanges()
                    Else
                        Caller.setStatus("Database could not be created/upgraded.")
                        Caller.setEnhancedSecurity(False)
                    End If
                Else
                    Caller.setStatus("Unable to connect to selected Database")
                    Caller.setEnhancedSecurity(False)
                End If
                ' Final close for the database-level connection in both the success and the
                ' failure paths.
                If Not IsNothing(SQLConn) Then
                    SQLConn.Close()
                End If
            Else
                Caller.setStatus("Please supply Username and Password or set to integrated security for authentication.")
            End If
        Else
            Caller.setStatus("Please specify a database server.")
        End If

    End Sub

#End Region

#Region "Database Script handling"

    ''' <summary>
    ''' Runs one SQL file from the application's assets\sql folder over an already created
    ''' connection, opening it if needed. It returns True only after every batch ran. Every other
    ''' path, including exceptions, falls through to the end, where a Boolean function without a
    ''' Return yields False.
    ''' </summary>
    Private Function ExecuteDatabaseScript(SQLScriptName As String, SQLConn As SqlClient.SqlConnection) As Boolean

        Try
            ' Scripts are resolved relative to the application's base directory rather than the
            ' current working directory.
            Dim ScriptPath As String = AppDomain.CurrentDomain.BaseDirectory

            If Not String.IsNullOrEmpty(ScriptPath) Then
                ScriptPath += "assets\sql\"
                If Not String.IsNullOrEmpty(SQLScriptName) Then
                    ' The Using block disposes the reader on every exit, including the early
                    ' Return True and exceptions caught below.
                    Using SQLFile As New StreamReader(ScriptPath & SQLScriptName)
                    If Not IsNothing(SQLFile) Then
                        ' Callers may pass a closed connection; it is opened here, and its state
                        ' is checked again before use.
                        If SQLConn.State <> ConnectionState.Open Then
                            SQLConn.Open()
                        End If

                        If SQLConn.State = ConnectionState.Open Then
                            Caller.setStatus("Executing SQL script " & SQLScriptName)
                            Dim Batchreader As New SelraVik.MDT.Model.SQLBatchReader(SQLFile)
                            Dim BatchCount As Integer = 0

                            ' The batch reader splits the file into separate statements that are
                            ' sent one by one, because a single command cannot contain batch
                            ' separators.
                            For Each SQLStatement In Batchreader.ReadAll
                                ' Empty batches, such as those produced by consecutive separators,
                                ' are skipped instead of being sent as empty commands.
                                If Not String.IsNullOrEmpty(SQLStatement) Then
                                    Dim SQLCmd = SQLConn.CreateCommand
                                    SQLCmd.CommandText = SQLStatement
                                    SQLCmd.ExecuteNonQuery()
                                End If
                            Next
                            ' Reached only when no statement threw; a failing statement jumps to
                            ' the Catch and the function returns False.
                            Return True
                        Else
                            Caller.setStatus("Unable to connect to the specified Database.")
                        End If
                    Else
                        Caller.setStatus("Unable to read SQL Script " & SQLScriptName)
                    End If
                    End Using
                End If
            Else
                ' An empty base directory or an empty script name produces no success and falls
                ' through to the False result; only the base directory case reports a message.
                Caller.setStatus("Unable to get Base Directory.")
            End If
        Catch ex As Exception
            ' Errors are reported to the client, not rethrown, so the caller sees them only as a
            ' False result plus status lines.
            Caller.setStatus(ex.Message)
            If Not IsNothing(ex.InnerException) Then
                Caller.setStatus(ex.InnerException.ToString)
                If Not IsNothing(ex.InnerException.InnerException) Then
                    Caller.setStatus(ex.InnerException.InnerException.ToString)
                End If
            End If
        End Try

    End Function

#End Region


End Class
