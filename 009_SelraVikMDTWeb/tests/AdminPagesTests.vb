Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing
Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Web
Imports SelraVik.MDT.Web.Areas.Admin
Imports SelraVik.MDT.Web.Areas.Admin.Controllers
Imports SignalR.Hubs
Imports Telerik.Web.Mvc
Imports Xunit

''' <summary>
''' The Admin and Monitor pages through their controllers and MDTHub, as a signed-in
''' user's requests reach them, against an MDT database of their own on the SQL Server stand-in.
''' </summary>
Public Class AdminPagesTests
    Implements IClassFixture(Of AdminPagesTests.Database)

    ''' <summary>The MDT database with a user and an access role, two monitoring events and an SCCM site database.</summary>
    Public Class Database
        Inherits MDTDatabase
        ''' <summary>
        ''' Named after the MDT database. Settings passes this name to the program as SiteDB, and
        ''' the SCCM site tests point the site database fields at it.
        ''' </summary>
        Public ReadOnly SiteDB As String = Name & "_SMS"

        ''' <summary>
        ''' dave is not an admin. "Computer readers" is the only role seeded here, which the tests
        ''' rely on when they refer to access role 1 and expect its name.
        ''' </summary>
        Sub New()
            Dim context As New MDTEntities(EntityConnectionString)
            Call New UserRepository(context).Add(New User With {.Username = "LAB\dave", .IsAdmin = False})
            Call New AccessRoleRepository(context).Add(New AccessRole With {.Name = "Computer readers", .Type = "C", .Details = 1})
            ' The site database must exist before the connection below switches to it.
            Create(SiteDB)
            Using connection As New SqlConnection(Utilities.CreateConnectionString(Server, Name, False, "sa", "sa", Utilities.ConnectionStringType.SQLConnection))
                connection.Open()
                ' Two events with default values. The Deployments test expects exactly the IDs 1
                ' and 2, so no other rows may be added to this table.
                Call New SqlCommand("INSERT INTO [dbo].[MonitoringEvents] DEFAULT VALUES", connection).ExecuteNonQuery()
                Call New SqlCommand("INSERT INTO [dbo].[MonitoringEvents] DEFAULT VALUES", connection).ExecuteNonQuery()
                ' The same open connection is reused for the site database, so the script's
                ' batches run there and not in the MDT database.
                connection.ChangeDatabase(SiteDB)
                Using reader As New StreamReader(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "assets", "sql", "SCCMSiteDB.sql"))
                    ' Each batch from the reader runs as its own command, in script order. A
                    ' failing batch throws and stops the fixture.
                    For Each batch In New SQLBatchReader(reader).ReadAll
                        Call New SqlCommand(batch, connection).ExecuteNonQuery()
                    Next
                End Using
            End Using
        End Sub

        Public Function Settings(EnhancedSecurity As Boolean) As String()
            Return MyBase.Settings(EnhancedSecurity).Concat({"SiteDB", SiteDB, "LdapServer", If(Environment.GetEnvironmentVariable("LdapServer"), "127.0.0.1:3890"),
                                                             "WmiSeedFile", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sccm-site.json")}).ToArray
        End Function
    End Class

    Private ReadOnly db As Database

    Sub New(db As Database)
        Me.db = db
    End Sub

    ''' <summary>
    ''' An uploaded file held in memory, with just the members the upload action reads.
    ''' </summary>
    Private Class Posted
        Inherits HttpPostedFileBase
        Public Name As String, Data As Byte()
        Public Overrides ReadOnly Property FileName As String
            Get
                Return Name
            End Get
        End Property
        Public Overrides ReadOnly Property ContentLength As Integer
            Get
                Return Data.Length
            End Get
        End Property
        Public Overrides ReadOnly Property InputStream As Stream
            Get
                ' A new stream is made on every read, so each reader starts at position 0 however
                ' often the property is read.
                Return New MemoryStream(Data)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Only enumeration of names and lookup by name are given. A name that was never posted throws
    ''' KeyNotFoundException from the dictionary.
    ''' </summary>
    Private Class Files
        Inherits HttpFileCollectionBase
        Public ReadOnly Posted As New Dictionary(Of String, HttpPostedFileBase)
        Public Overrides Function GetEnumerator() As IEnumerator
            Return Posted.Keys.GetEnumerator
        End Function
        Default Public Overrides ReadOnly Property Item(name As String) As HttpPostedFileBase
            Get
                Return Posted(name)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A request with just enough set for routing and UrlHelper to build application-relative URLs
    ''' such as /Admin/AccessRoleMember/Index/1.
    ''' </summary>
    Private Class Sent
        Inherits HttpRequestBase
        ''' <summary>
        ''' One collection per request, so a test can put a file into it through the controller
        ''' before it calls the action.
        ''' </summary>
        Public Overrides ReadOnly Property Files As HttpFileCollectionBase = New Files
        Public Overrides ReadOnly Property ApplicationPath As String = "/"
        Public Overrides ReadOnly Property PathInfo As String = ""
        Public Overrides ReadOnly Property AppRelativeCurrentExecutionFilePath As String = "~/"
        Public Overrides ReadOnly Property ServerVariables As Specialized.NameValueCollection = New Specialized.NameValueCollection
    End Class

    Private Class Answer
        Inherits HttpResponseBase
        ''' <summary>
        ''' Returns the path unchanged, so URLs built by UrlHelper come out without a session or
        ''' cookie modifier.
        ''' </summary>
        Public Overrides Function ApplyAppPathModifier(virtualPath As String) As String
            Return virtualPath
        End Function
    End Class

    ''' <summary>
    ''' User is settable so that Request can sign in the requested name.
    ''' </summary>
    Private Class SignedIn
        Inherits HttpContextBase
        Public Overrides Property User As IPrincipal
        Public Overrides ReadOnly Property Request As HttpRequestBase = New Sent
        Public Overrides ReadOnly Property Response As HttpResponseBase = New Answer
    End Class

    ''' <summary>The controller as the user's request reaches it, its URLs made from the program's routes.</summary>
    Private Shared Function Request(Of T As Controller)(Controller As T, Optional Name As String = "LAB\alice", Optional Form As String = "") As T
        ' A new route table for each request. The Admin area's routes go in first and the
        ' application's routes after them, so area routes come first in the table.
        Dim routes As New RouteCollection
        Call New AdminAreaRegistration().RegisterArea(New AreaRegistrationContext("Admin", routes))
        MvcApplication.RegisterRoutes(routes)
        Dim http As New SignedIn With {.User = New GenericPrincipal(New GenericIdentity(Name), Nothing)}
        ' The route data is empty because the tests call the actions directly and no routing picks
        ' the action.
        Controller.ControllerContext = New ControllerContext(http, New RouteData, Controller)
        Controller.Url = New UrlHelper(Controller.ControllerContext.RequestContext, routes)
        ' The form string is parsed like a query string with the invariant culture. For example,
        ' "Username=LAB%5Cerin" gives the value LAB\erin for model binding.
        Controller.ValueProvider = New NameValueCollectionValueProvider(HttpUtility.ParseQueryString(Form), System.Globalization.CultureInfo.InvariantCulture)
        Return Controller
    End Function

    ''' <summary>Where a result leads ("area/controller/action/id") or the view's name and the fields in error.</summary>
    Private Shared Function Said(Result As ActionResult) As String
        ' For a redirect, the route values are joined in the fixed order area, controller, action,
        ' id, and missing keys are skipped. An empty area gives a leading slash: "", Home,
        ' NoAccess becomes "/Home/NoAccess".
        Dim redirect = TryCast(Result, RedirectToRouteResult)
        If redirect IsNot Nothing Then
            Return String.Join("/", {"area", "controller", "action", "id"}.Where(Function(k) redirect.RouteValues.ContainsKey(k)).Select(Function(k) redirect.RouteValues(k)))
        End If
        ' Any result that is neither a redirect nor a view, such as a JsonResult, throws
        ' InvalidCastException here.
        Dim view = CType(Result, ViewResultBase)
        ' For example, "view Create Username" means the Create view came back with an error on
        ' Username.
        Return "view " & view.ViewName & String.Concat(view.ViewData.ModelState.Where(Function(s) s.Value.Errors.Count > 0).Select(Function(s) " " & s.Key))
    End Function

    Private Shared Function Rows(Of M)(Result As ActionResult, Text As Func(Of M, String)) As String
        ' Only works for a ViewResult whose model is a grid model of M. Each row of its Data is
        ' turned into text and the rows are joined with commas.
        Return String.Join(",", CType(CType(Result, ViewResult).Model, GridModel(Of M)).Data.Select(Text))
    End Function

    Private Shared Function Model(Of M)(Result As ActionResult) As M
        ' Takes only a ViewResult. A partial view result fails the cast, which is why the package
        ' checks read PartialViewResult directly.
        Return CType(CType(Result, ViewResult).Model, M)
    End Function

    ''' <summary>A custom setting column, a list with entries, a category with two settings (one of the list), a group with it.</summary>
    <Fact>
    Public Sub Settings_CategoryGroupListAndCustomSetting()
        ' Runs with enhanced security off, so no access check stands between the requests and the
        ' pages.
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"BranchCode", "view Index Name", "German,English", "Text:BranchCode,List:KeyboardLocale", "True", "Index,Index", "Regional"}, domain.Run(AddressOf SettingsPages))
        End Using
    End Sub

    Private Shared Function SettingsPages() As String()
        ' The created column name is read back from ViewData("SettingCreated"). The empty name is
        ' expected to return the Index view with an error on Name.
        Dim created = Request(New CustomSettingsController).Create("BranchCode", "Save")
        Dim refused = Request(New CustomSettingsController).Create("", "Save")
        ' The new list's ID is taken from the redirect's route values.
        Dim list = CInt(CType(Request(New ListController).Create(New SelraVik.MDT.Model.List With {.Name = "Keyboards"}, "Save"), RedirectToRouteResult).RouteValues("id"))
        Request(New ListController).Update(list, "Keyboards", "", False, New FormCollection, "Save", New ListEntry With {.Text = "German", .Value = "0407:00000407"})
        ' Single fails unless the first update left exactly one entry.
        Dim first = Model(Of SelraVik.MDT.Model.List)(Request(New ListController).Edit(list)).ListEntries.Single.ID
        ' The form field Entries_1 carries the existing German entry's ID next to the new English
        ' one. The test expects them in the order German, English by Sequence.
        Request(New ListController).Update(list, "Keyboards", "", False, New FormCollection From {{"Entries_1", first.ToString}}, "Save", New ListEntry With {.Text = "English", .Value = "0409:00000409"})
        Dim category = CInt(CType(Request(New CategoryController).Create(New Category With {.Name = "Regional"}, "Save"), RedirectToRouteResult).RouteValues("id"))
        ' Type "-2" makes BranchCode a text setting, and the next update uses the list's ID as
        ' Type. The test expects these to read back as Text and List.
        Request(New CategoryController).Update(category, "Regional", "", New FormCollection, "Save", New Settings_Category With {.Column_Name = "BranchCode", .Type = "-2"})
        Request(New CategoryController).Update(category, "Regional", "", New FormCollection From {{"Setting_1", "BranchCode"}}, "Save", New Settings_Category With {.Column_Name = "KeyboardLocale", .Type = list.ToString})
        ' Creating a category under a name that already exists is expected to lead to the same ID.
        Dim again = CInt(CType(Request(New CategoryController).Create(New Category With {.Name = "Regional"}, "Save"), RedirectToRouteResult).RouteValues("id"))
        Dim group = CInt(CType(Request(New GroupController).Create(New Group With {.Name = "Branch"}, "Save"), RedirectToRouteResult).RouteValues("id"))
        ' The category's ID is passed as the last argument of the group update, which links the
        ' category to the group.
        Request(New GroupController).Update(group, "Branch", "", New FormCollection, "Save", category)
        Return {CStr(CType(created, ViewResult).ViewData("SettingCreated")), Said(refused),
                String.Join(",", Model(Of SelraVik.MDT.Model.List)(Request(New ListController).Edit(list)).ListEntries.OrderBy(Function(e) e.Sequence).Select(Function(e) e.Text)),
                String.Join(",", Model(Of CategoryFormModel)(Request(New CategoryController).Edit(category)).Category.Settings_Categories.OrderBy(Function(s) s.Sequence).Select(Function(s) s.Type & ":" & s.Column_Name)),
                (again = category).ToString,
                Said(Request(New CategoryController).Create(New Category With {.Name = "Cancelled"}, MyRes.MDTResources.Cancel)) & "," & Said(Request(New CategoryController).Edit(0)),
                String.Join(",", Model(Of GroupFormModel)(Request(New GroupController).Edit(group)).Group.Categories_Groups.Select(Function(c) c.Category.Name))}
    End Function

    ''' <summary>
    ''' A user assigned to an access role for two computers, listed by role and by user, one removed, another assigned
    ''' through the access role service;
    ''' with enhanced security the user may read the computer left, no other, and strangers leave the Admin area.
    ''' </summary>
    <Fact>
    Public Sub AccessRoles_AssignListRemove_AndEnhancedSecurity()
        ' The first run assigns and removes memberships. The second run, with enhanced security
        ' on, checks dave against what the first run left (computers 7 and 11).
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"/Admin/AccessRoleMember/Index/1", "LAB\dave:7,LAB\dave:9", "Computer readers,Computer readers", "LAB\dave:7", "True", "LAB\dave:7,LAB\dave:11"}, domain.Run(AddressOf AccessRolePages))
        End Using
        Using domain As New SettingsDomain(db.Settings(True))
            Assert.Equal({"/Home/NoAccess", "True", "False", "False"}, domain.Run(AddressOf EnhancedSecurity))
        End Using
    End Sub

    Private Shared Function AccessRolePages() As String()
        Dim user = New UserService().GetUsers("LAB\dave").Single.ID
        ' Role 1 is "Computer readers". The JSON data is an anonymous object, so its redirect URL
        ' is read by late binding through CallByName.
        Dim assigned = CType(Request(New AccessRoleMemberController).AssignUsers(1, {user.ToString}, {"7", "9"}), JsonResult).Data
        Dim member = Request(New AccessRoleMemberController)._Index(1)
        ' Picks the membership for instance 9 so that it can be removed, leaving only 7 before 11
        ' is added.
        Dim ninth = Model(Of GridModel(Of AccessRoleMemberDetailsModel))(member).Data.Single(Function(m) m.Instance = 9).ID
        Return {CStr(CallByName(assigned, "redirect", CallType.Get)),
                Rows(Of AccessRoleMemberDetailsModel)(member, Function(m) m.UserName & ":" & m.Instance),
                Rows(Of AccessRoleMemberDetailsModel)(Request(New AccessRoleMemberController)._IndexUser(user), Function(m) m.AccessRoleName),
                Rows(Of AccessRoleMemberDetailsModel)(Request(New AccessRoleMemberController)._Delete(ninth, AccessRoleID:=1), Function(m) m.UserName & ":" & m.Instance),
                New AccessRoleService().AssignUsers(1, {user.ToString}, {"11"}).ToString,
                Rows(Of AccessRoleMemberDetailsModel)(Request(New AccessRoleMemberController)._Index(1), Function(m) m.UserName & ":" & m.Instance)}
    End Function

    Private Shared Function EnhancedSecurity() As String()
        Dim dave As New GenericPrincipal(New GenericIdentity("LAB\dave"), Nothing)
        Dim access As New AccessService
        ' A stranger is sent to /Home/NoAccess. Read on computer 7 passes through the remaining
        ' membership, while computer 9 and Write on 7 are refused.
        Return {Said(Request(New CategoryController, "LAB\nobody").Index()),
                access.HasAccess(dave, "Computer", 7, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Read).ToString,
                access.HasAccess(dave, "Computer", 9, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Read).ToString,
                access.HasAccess(dave, "Computer", 7, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write).ToString}
    End Function

    ''' <summary>An Applications.xml with two applications uploaded (an empty file adds none and says so); an application's references renamed, listed, deleted.</summary>
    <Fact>
    Public Sub Applications_UploadRenameDelete()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"Admin/Application/Index:File is empty!", "", "Admin/Application/Index:Imported Applications", "7-Zip,Adobe Reader X", "Index", "HQ-W13:{A2}", "Index"}, domain.Run(AddressOf ApplicationPages))
        End Using
    End Sub

    Private Shared Function ApplicationPages() As String()
        ' Lists the application names as one string, so "" means no applications at all.
        Dim apps = Function() String.Join(",", New Areas.Admin.ApplicationService().GetApplications().Select(Function(a) a.ApplicationName))
        Dim upload = Function(Data As String)
                         ' Each upload uses a new controller. The file goes into that controller's
                         ' own request under the field name "file".
                         Dim controller = Request(New ApplicationController)
                         CType(controller.Request.Files, Files).Posted("file") = New Posted With {.Name = "Applications.xml", .Data = Text.Encoding.UTF8.GetBytes(Data)}
                         ' Joins the redirect target and the TempData message with a colon, for
                         ' example "Admin/Application/Index:File is empty!".
                         Return Said(controller.Upload("Upload", "Synchronize")) & ":" & CStr(controller.TempData("Message"))
                     End Function
        Dim emptyFile = upload("")
        Dim empty = apps()
        ' The second application has a FullName and a Name. The test expects "Adobe Reader X", so
        ' the full name is the one listed.
        Dim uploaded = upload("<applications><application guid=""{A}"" enable=""True""><Name>7-Zip</Name><Version>9.20</Version></application>" &
                              "<application guid=""{B}"" hide=""True""><FullName>Adobe Reader X</FullName><Name>Reader</Name></application></applications>")
        Dim names = apps()
        ' A location that references {A}, so that the rename can be seen in its reference, which
        ' becomes HQ-W13:{A2}.
        Dim location = New LocationService().AddLocation(New LocationDetailsModel With {.Location = "HQ-W13"}).ID
        Call New Settings_ApplicationService().Add("Location", location, "{A}")
        Dim renamed = Said(Request(New ApplicationController).Update("{A}", "{A2}", "Save"))
        Dim references = String.Join(",", Model(Of List(Of Settings_ElementReferenceModel))(Request(New ApplicationController).List("{A2}")).Select(Function(r) r.IdentityName & ":" & r.ElementValue))
        Request(New ApplicationController).Delete("{A2}")
        ' After the delete, listing {A2} is expected to redirect to Index.
        Return {emptyFile, empty, uploaded, names, renamed, references, Said(Request(New ApplicationController).List("{A2}"))}
    End Function

    ''' <summary>AD sites discovered from the directory (MDTHub.getSites), SCCM sites from the site server over WMI (MDTHub.discoverEnvironment).</summary>
    <Fact>
    Public Sub Discovery_ADSitesAndSCCMSites()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"Branch:Hamburg:Branch office,Default-First-Site-Name:Berlin:", "refreshGrid", "PS1:SMS_PS1:True,PS2:SMS_PS2:False", "refreshGrid", "Please enter a servername."}, domain.Run(AddressOf Discovery))
        End Using
    End Sub

    ''' <summary>
    ''' Records each message the hub sends as its method name followed by its arguments. Any payload
    ''' that is not a ClientHubInvocation throws InvalidCastException.
    ''' </summary>
    Private Class Recorder
        Implements SignalR.IConnection
        Public ReadOnly Calls As New List(Of String)
        Public Function Send(signal As String, value As Object) As Threading.Tasks.Task Implements SignalR.IConnection.Send
            Dim invocation = CType(value, ClientHubInvocation)
            Calls.Add(invocation.Method & String.Concat(invocation.Args.Select(Function(a) " " & a.ToString)))
            Return Threading.Tasks.Task.FromResult(0)
        End Function
    End Class

    Private Shared Function Discovery() As String()
        Dim connection As New Recorder
        ' The connection ID "c1" is used for both the caller context and the caller proxy, and
        ' both proxies send through the one recorder.
        Dim hub As New MDTHub With {.Context = New HubCallerContext("c1", Nothing), .Caller = New StatefulSignalProxy(connection, "c1", "MDTHub", Nothing), .Clients = New ClientProxy(connection, "MDTHub")}
        ' Reads the AD sites from the directory named in the LdapServer setting. The grid
        ' afterwards is expected to show two sites with their locations and descriptions.
        hub.getSites("selravik.test", "CN=Administrator,CN=Users,DC=selravik,DC=test", "Passw0rd!")
        Dim sites = Rows(Of ADSiteDetailsModel)(Request(New ADSiteController)._Index(), Function(s) s.SiteName & ":" & s.Location & ":" & s.Description)
        ' The last message after each discovery is expected to be refreshGrid.
        Dim afterSites = connection.Calls.Last
        hub.discoverEnvironment("sccm01")
        Dim sccm = Rows(Of SCCMSiteDetailsModel)(Request(New SCCMSiteController)._Index(), Function(s) s.SiteCode & ":" & s.DBName & ":" & s.Default)
        Dim afterSCCM = connection.Calls.Last
        ' An empty server name only sends a status message. Removing the method name leaves the
        ' text the test compares.
        hub.discoverEnvironment("")
        Return {sites, afterSites, sccm, afterSCCM, connection.Calls.Last.Replace("setStatus ", "")}
    End Function

    ''' <summary>The applications of an SCCM site read from its site database (SCCM2012 repository) once the site's database is set on the SCCM site page.</summary>
    <Fact>
    Public Sub SCCMSiteDatabase_ApplicationsOfTheSite()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"Adobe Reader X,Microsoft Office 2010", "Microsoft Office 2010", ""}, domain.Run(AddressOf SiteApplications))
        End Using
    End Sub

    Private Shared Function SiteApplications() As String()
        Dim settings = System.Web.Configuration.WebConfigurationManager.AppSettings
        ' The site is added first. Its database fields are then set through the controller,
        ' pointing at the site database the fixture made.
        Call New SCCMSiteService().AddSCCMSite(New SCCMSiteDetailsModel With {.SiteCode = "P14", .ServerName = "sccm14"})
        Request(New SCCMSiteController)._Update(New SCCMSiteDetailsModel With {.SiteCode = "P14", .ServerName = "sccm14", .DBServer = settings("MDTDBServer"), .DBName = settings("SiteDB"),
                                                                             .DBUsername = "sa", .DBPassword = "sa", .ApplicationCollectionID = "PS100010"})
        Dim search = Function(Code As String, Text As String)
                         Dim result = Request(New ApplicationsController)._Search(Code, Text)
                         ' _Search is expected to return Nothing for an unknown site code such as
                         ' "NONE", which is shown as "".
                         Return If(result Is Nothing, "", Rows(Of ApplicationListModel)(result, Function(a) a.ApplicationName))
                     End Function
        ' The names from the first search are sorted, so the check does not depend on the order
        ' _Search returns them in.
        Return {String.Join(",", search("P14", "").Split(","c).OrderBy(Function(a) a)), search("P14", "Office"), search("NONE", "")}
    End Function

    ''' <summary>
    ''' A computer's packages, one typed and one found in the site database of an SCCM 2007 site (the search
    ''' offers the sites of ProviderVersion 4.x, finds the programs a task sequence may install), reordered, one removed.
    ''' </summary>
    <Fact>
    Public Sub SCCMSiteDatabase_PackagesOfAComputer()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"P07", "Office 2007 PS100001:Office Install", "Packages", "/Packages/Computer/16", "PS100009:Setup,PS100001:Office Install",
                          "Packages", "PS100001:Office Install,PS100009:Setup", "Packages", "PS100009:Setup"}, domain.Run(AddressOf SitePackages))
        End Using
    End Sub

    Private Shared Function SitePackages() As String()
        Dim settings = System.Web.Configuration.WebConfigurationManager.AppSettings
        ' One site with ProviderVersion 4.x and one with 5.x. Only P07 is expected in the search's
        ' site list, which the Intersect shows.
        For Each site In {"P07:4.00.6487.2000", "P12:5.00.7804.1000"}
            Call New SCCMSiteService().AddSCCMSite(New SCCMSiteDetailsModel With {.SiteCode = site.Split(":"c)(0), .ServerName = "sccm", .ProviderVersion = site.Split(":"c)(1),
                                                                                 .DBServer = settings("MDTDBServer"), .DBName = settings("SiteDB"), .DBUsername = "sa", .DBPassword = "sa"})
        Next
        ' Reads the package values, in order, from the model of the Index partial view for
        ' computer 16.
        Dim packages = Function() String.Join(",", CType(CType(Request(New PackagesController).Index("Computer", 16), PartialViewResult).Model, Settings_ElementListModel).Elements.Select(Function(p) CType(p, Settings_PackageModel).Value))
        Dim sites = CType(CType(Request(New PackagesController).Search("Computer", 16), PartialViewResult).ViewData("SCCMSites"), IEnumerable(Of SCCMSiteDetailsModel))
        Dim list = Function(Result As ActionResult) CType(Result, RedirectToRouteResult).RouteName
        ' An empty button name with a typed value adds that package. The result is expected to
        ' redirect to the route named "Packages".
        Dim typed = list(Request(New PackagesController).UpdateSequence("Computer", 16, New FormCollection, "", "PS100009:Setup"))
        ' Single fails unless searching P07 for "Office" finds exactly one package program.
        Dim found = Model(Of GridModel(Of PackageListModel))(Request(New PackagesController)._Search("P07", "Office")).Data.Single
        Dim added = CType(Request(New PackagesController)._SelectPackages(16, "Computer", New List(Of String) From {found.PackageProgramName}), JsonResult).Data
        ' The posted list puts Office Install first. After saving, Delete of sequence 1 removes it
        ' and leaves only PS100009:Setup.
        Dim reorder As New FormCollection From {{"Elements[0]", "PS100001:Office Install"}, {"Elements[1]", "PS100009:Setup"}}
        Return {String.Join(",", sites.Select(Function(s) s.SiteCode).Intersect({"P07", "P12"})), found.PackageName & " " & found.PackageProgramName, typed,
                CStr(CallByName(added, "redirect", CallType.Get)), packages(),
                list(Request(New PackagesController).UpdateSequence("Computer", 16, reorder, MyRes.MDTResources.Save, "")), packages(),
                list(Request(New PackagesController).Delete("Computer", 16, 1)), packages()}
    End Function

    ''' <summary>The deployments page shows the monitoring events of the MDT database (008).</summary>
    <Fact>
    Public Sub Deployments_ShowTheMonitoringEvents()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal("1,2", domain.Run(AddressOf Events))
        End Using
    End Sub

    Private Shared Function Events() As String
        ' The IDs are sorted so the result does not depend on the order the controller returns the
        ' events in.
        Return String.Join(",", Model(Of List(Of SelraVik.MDT.Monitoring.Model.MonitoringEvent))(New Areas.Monitor.Controllers.DeploymentController().Index()).Select(Function(e) e.ID).OrderBy(Function(i) i))
    End Function

    ''' <summary>Users: two added (one without a user name, refused), one edited, one deleted; the list searched.</summary>
    <Fact>
    Public Sub Users_AddRefuseEditDelete()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"Index", "view Create Username", "LAB\erin:Erin:True", "Index", ""}, domain.Run(AddressOf UserPages))
        End Using
    End Sub

    Private Shared Function UserPages() As String()
        ' Each call makes a UserController whose value provider holds the given form fields, which
        ' Bind later reads.
        Dim form = Function(Fields As String) Request(New UserController, Form:=Fields)
        Dim added = form("Username=LAB%5Cerin&Lastname=Example")
        Dim refused = form("Username=&Lastname=Nobody")
        ' A valid user redirects to Index. An empty user name is expected to come back as the
        ' Create view with an error on Username.
        Dim saved = {Said(added.Create(Bind(Of UserDetailsModel)(added), "Save")), Said(refused.Create(Bind(Of UserDetailsModel)(refused), "Save"))}
        ' Finds erin's database ID through the Index search, so the edit and delete can use it.
        Dim erin = Model(Of IQueryable(Of UserListModel))(Request(New UserController).Index("erin")).Single.ID
        Dim edit = form("ID=" & erin & "&Username=LAB%5Cerin&Firstname=Erin&IsAdmin=true")
        edit.Update(Bind(Of UserDetailsModel)(edit), "Save")
        Dim edited = Model(Of UserDetailsModel)(Request(New UserController).Edit(erin))
        ' After the delete, the same search is expected to find nobody and give "".
        Return saved.Concat({edited.Username & ":" & edited.Firstname & ":" & edited.IsAdmin, Said(Request(New UserController).Delete(erin)),
                            String.Join(",", Model(Of IQueryable(Of UserListModel))(Request(New UserController).Index("erin")).Select(Function(u) u.Username))}).ToArray
    End Function

    ''' <summary>Access roles: one made with its levels per area leads to its members; edited, found, deleted.</summary>
    <Fact>
    Public Sub AccessRoles_CreateEditDelete()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"AccessRoleMember/Index/ID", "Location editors:L:3:1:0", "Location editors", "Index", ""}, domain.Run(AddressOf AccessRoleEdits))
        End Using
    End Sub

    Private Shared Function AccessRoleEdits() As String()
        ' Made under one name and renamed below, so the later search for "editors" can only find
        ' it after the update.
        Dim create = Request(New AccessRoleController, Form:="Name=Location+keepers&Type=L&Details=3&Settings=1&Default=false&GroupID=1")
        Dim created = CType(create.Create(Bind(Of AccessRoleDetailsModel)(create), "Save"), RedirectToRouteResult)
        ' RouteValues looks up keys without regard to case, so "ID" finds the value that Said
        ' reads as "id".
        Dim id = CInt(created.RouteValues("ID"))
        Dim update = Request(New AccessRoleController, Form:="ID=" & id & "&Name=Location+editors&Type=L&Details=3&Settings=1&GroupID=1")
        update.Update(Bind(Of AccessRoleDetailsModel)(update), "Save")
        Dim edited = Model(Of AccessRoleDetailsModel)(Request(New AccessRoleController).Edit(id))
        Dim found = Function() String.Join(",", Model(Of IQueryable(Of AccessRoleDetailsModel))(Request(New AccessRoleController).Index("editors")).Select(Function(a) a.Name))
        ' The database ID is replaced in the redirect text so the expected string stays fixed.
        ' Roles is not posted and is expected to read back as 0.
        Return {Said(created).Replace("/" & id, "/ID"), String.Join(":", edited.Name, edited.Type, edited.Details, edited.Settings, edited.Roles),
                found(), Said(Request(New AccessRoleController).Delete(id)), found()}
    End Function

    ''' <summary>Roles and packages: one used by two identities renamed for both, a reference deleted, then the name.</summary>
    <Fact>
    Public Sub RolesAndPackages_RenameListDeleteReference()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"Index", "PC-R1:Sales EU,HQ-R1:Sales EU", "List", "HQ-R1", "False",
                          "Index", "PC-R1:ZIP00002,HQ-R1:ZIP00002", "List", "HQ-R1", "False"}, domain.Run(AddressOf RoleAndPackagePages))
        End Using
    End Sub

    Private Shared Function RoleAndPackagePages() As String()
        Dim context As New MDTEntities(Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection))
        Dim computer = New ComputerService().AddComputer(New ComputerDetailsModel With {.Description = "PC-R1", .AssetTag = "R1"}).ID
        Dim location = New LocationService().AddLocation(New LocationDetailsModel With {.Location = "HQ-R1"}).ID
        ' The same role and package are given to the computer (C) and the location (L), so each
        ' rename must change two references.
        For Each identity In {Tuple.Create("C"c, computer), Tuple.Create("L"c, location)}
            Call New Settings_RoleRepository(context).Add(identity.Item1, identity.Item2, "Sales")
            Call New Settings_PackageRepository(context).Add(identity.Item1, identity.Item2, "ZIP00001")
        Next
        Dim references = Function(Result As ActionResult) String.Join(",", Model(Of List(Of Settings_ElementReferenceModel))(Result).Select(Function(r) r.IdentityName & ":" & r.ElementValue))
        ' The role's DeleteReference takes the type letter "C", while the package's call below
        ' takes "Computer". Both are expected to leave only HQ-R1.
        Dim role = {Said(Request(New Areas.Admin.Controllers.RoleController).Update("Sales", "Sales EU", "Save")), references(Request(New Areas.Admin.Controllers.RoleController).List("Sales EU")),
                    Said(Request(New Areas.Admin.Controllers.RoleController).DeleteReference("Sales EU", "C", 1, computer)), references(Request(New Areas.Admin.Controllers.RoleController).List("Sales EU")).Split(":"c)(0)}
        Request(New Areas.Admin.Controllers.RoleController).Delete("Sales EU")
        Dim package = {Said(Request(New PackageController).Update("ZIP00001", "ZIP00002", "Save")), references(Request(New PackageController).List("ZIP00002")),
                       Said(Request(New PackageController).DeleteReference("ZIP00002", "Computer", 1, computer)), references(Request(New PackageController).List("ZIP00002")).Split(":"c)(0)}
        Request(New PackageController).Delete("ZIP00002")
        ' After the deletes, each Index is expected not to list the name, so both checks give
        ' False.
        Return role.Concat({Model(Of IQueryable(Of Areas.Admin.RoleDetailsModel))(Request(New Areas.Admin.Controllers.RoleController).Index()).Any(Function(r) r.Name = "Sales EU").ToString}).
            Concat(package).Concat({Model(Of IQueryable(Of ElementDetailsModel))(Request(New PackageController).Index()).Any(Function(p) p.Name = "ZIP00002").ToString}).ToArray
    End Function

    ''' <summary>Category references: the identities with a value in one of the category's settings; one cleared.</summary>
    <Fact>
    Public Sub CategoryReferences_ListAndDelete()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"Computer PC-K1 OrgName=Contoso 1,Location HQ-K1 OrgName=Contoso 1,Location HQ-K1 Home_Page=http://hq 2", "List", "HQ-K1 OrgName,HQ-K1 Home_Page"}, domain.Run(AddressOf CategoryReferences))
        End Using
    End Sub

    Private Shared Function CategoryReferences() As String()
        Dim context As New MDTEntities(Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection))
        Dim computer = New ComputerService().AddComputer(New ComputerDetailsModel With {.Description = "PC-K1", .AssetTag = "K1"}).ID
        Dim location = New LocationService().AddLocation(New LocationDetailsModel With {.Location = "HQ-K1"}).ID
        ' Each identity gets a CoreSettings row before its settings are edited through the
        ' repository.
        context.CoreSettings.AddObject(New CoreSetting With {.Type = "C", .Id = computer, .OSInstall = "YES"})
        context.CoreSettings.AddObject(New CoreSetting With {.Type = "L", .Id = location, .OSInstall = "YES"})
        context.SaveChanges()
        Dim settings As New Settings_Repository(context)
        settings.Edit("C"c, computer, New List(Of SimpleSetting) From {New SimpleSetting With {.Name = "OrgName", .Value = "Contoso"}})
        settings.Edit("L"c, location, New List(Of SimpleSetting) From {New SimpleSetting With {.Name = "OrgName", .Value = "Contoso"}, New SimpleSetting With {.Name = "Home_Page", .Value = "http://hq"}})
        Dim category = New CategoryService().Add("Branding", "")
        For Each column In {"OrgName", "Home_Page"}
            ' Both columns become text settings of the Branding category, so any identity with a
            ' value in either one is a reference.
            Call New Settings_CategoryRepository(context).Add(New Settings_Category With {.CategoryID = category.ID, .Column_Name = column, .Type = "-2"})
        Next
        Dim listed = Model(Of List(Of Settings_ElementReferenceModel))(Request(New CategoryController).List("Branding"))
        Dim deleted = Said(CType(Request(New CategoryController).DeleteReference("Branding", "Computer", 1, computer), ActionResult))
        Return {String.Join(",", listed.Select(Function(r) String.Format("{0} {1} {2}={3} {4}", r.IdentityTypeName, r.IdentityName, r.ElementType, r.ElementValue, r.ElementSequence))), deleted,
                Rows(Of Settings_ElementReferenceModel)(Request(New CategoryController)._List("Branding"), Function(r) r.IdentityName & " " & r.ElementType)}
    End Function

    ''' <summary>With enhanced security a user who is no administrator is sent from these Admin pages and grids to NoAccess.</summary>
    <Fact>
    Public Sub UsersRolesPackagesErrorLog_NoAccessForOthers()
        Using domain As New SettingsDomain(db.Settings(True))
            ' Ten checks, each expected to redirect to /Home/NoAccess.
            Assert.Equal(Enumerable.Repeat("/Home/NoAccess", 10), domain.Run(AddressOf Others))
        End Using
    End Sub

    Private Shared Function Others() As String()
        ' Covers page actions and the underscore-named grid actions of several controllers,
        ' including the error log, all requested as dave, who is not an admin.
        Return {Said(Request(New UserController, "LAB\dave").Index()), Said(Request(New AccessRoleController, "LAB\dave").Delete(1)),
                Said(Request(New Areas.Admin.Controllers.RoleController, "LAB\dave").Update("a", "b", "Save")), Said(Request(New PackageController, "LAB\dave").List("a")),
                Said(CType(Request(New CategoryController, "LAB\dave").DeleteReference("a", "C", 1, 1), ActionResult)), Said(Request(New ElmahController, "LAB\dave").Index(Nothing)),
                Said(Request(New ApplicationController, "LAB\dave")._Search()), Said(Request(New ApplicationController, "LAB\dave")._List("a")),
                Said(Request(New AdministratorController, "LAB\dave")._List("a")), Said(Request(New CategoryController, "LAB\dave")._List("a"))}
    End Function
End Class
