Imports System.Globalization
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing
Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Web
Imports Telerik.Web.Mvc
Imports Xunit

''' <summary>
''' The identity pages through their controllers, each request made as the program makes it: a
''' signed-in user, the posted form fields bound by MVC's model binder, the program's settings.
''' </summary>
Public Class IdentityPagesTests
    Implements IClassFixture(Of IdentityPagesTests.Database)

    ''' <summary>The MDT database with the catalog's applications, an AD site, and a read-only user.</summary>
    Public Class Database
        Inherits MDTDatabase

        ''' <summary>
        ''' Runs once for the class. The applications get IDs "{Office}", "{Reader}" and "{Notepad}"
        ''' and names ending " W8", which the application test searches for. "Branch" is the site
        ''' the AD site test finds by "Bra".
        ''' </summary>
        Sub New()
            Dim context As New MDTEntities(EntityConnectionString)
            For Each app In {"Office", "Reader", "Notepad"}
                context.Applications.AddObject(New Application With {.ApplicationID = "{" & app & "}", .Name = app & " W8"})
            Next
            context.ADSites.AddObject(New ADSite With {.SiteName = "Branch"})
            context.SaveChanges()
            ' This user is not an admin. The role of type "C" with every access field set to 1,
            ' and the membership below, are what the enhanced-security tests rely on for this
            ' user.
            Dim reader = New UserRepository(context).Add(New User With {.Username = "LAB\carol", .IsAdmin = False})
            Dim role = New AccessRoleRepository(context).Add(New AccessRole With {.Name = "Computer readers", .Type = "C", .Details = 1, .Applications = 1, .Settings = 1, .GroupID = 1, .Roles = 1, .Packages = 1})
            Dim members As New AccessRoleMemberRepository(context)
            ' Uses the IDs of the user and role just added, so both Add calls must already have
            ' stored them. The membership itself is written by members.SaveChanges.
            members.AddAccessRoleMember(role.ID, reader.ID, 0)
            members.SaveChanges()
        End Sub

        ''' <summary>
        ''' Appends extra key and value strings after the base settings, as the AD site test does
        ''' with "LdapServer".
        ''' </summary>
        Public Function Settings(EnhancedSecurity As Boolean, ParamArray More As String()) As String()
            Return MyBase.Settings(EnhancedSecurity).Concat(More).ToArray
        End Function
    End Class

    Private ReadOnly db As Database

    Sub New(db As Database)
        Me.db = db
    End Sub

    ''' <summary>
    ''' Only User is overridden. HttpContextBase's other members throw NotImplementedException, so
    ''' this context serves only actions that need no more than the user.
    ''' </summary>
    Private Class SignedIn
        Inherits HttpContextBase
        Public Overrides Property User As IPrincipal
    End Class

    ''' <summary>The controller as a request of the user makes it, with the form fields posted.</summary>
    Private Shared Function Request(Of T As Controller)(Controller As T, Optional Form As String = "", Optional Name As String = "LAB\alice") As T
        Dim http As New SignedIn With {.User = New GenericPrincipal(New GenericIdentity(Name), Nothing)}
        Controller.ControllerContext = New ControllerContext(http, New RouteData, Controller)
        ' The form string is parsed like a query string, so "a=1&b=2" becomes fields a and b for
        ' the model binder. Invariant culture keeps value parsing independent of the machine's
        ' culture.
        Controller.ValueProvider = New NameValueCollectionValueProvider(HttpUtility.ParseQueryString(Form), CultureInfo.InvariantCulture)
        Return Controller
    End Function

    ''' <summary>Where a result leads: "route/controller/action/id", or "view Name" with the fields in error.</summary>
    Private Shared Function Said(Result As ActionResult) As String
        ' A redirect becomes route name, controller, action and id joined by "/", with null or
        ' empty parts left out. For example, controller Home and action NoAccess give
        ' "Home/NoAccess".
        Dim redirect = TryCast(Result, RedirectToRouteResult)
        If redirect IsNot Nothing Then
            Return String.Join("/", {redirect.RouteName, redirect.RouteValues("controller"), redirect.RouteValues("action"), redirect.RouteValues("id")}.Where(Function(p) p IsNot Nothing AndAlso p.ToString <> ""))
        End If
        Dim view = CType(Result, ViewResultBase)
        ' Lists the keys of fields in error in ordinal order. Errors on Model and MModel give
        ' "MModel,Model", since "MM" sorts before "Mo".
        Dim errors = String.Join(",", view.ViewData.ModelState.Where(Function(s) s.Value.Errors.Count > 0).Select(Function(s) s.Key).OrderBy(Function(k) k, StringComparer.Ordinal))
        ' Empty parts are dropped, so a view with no set name and no errors reads just "view".
        Return String.Join(" ", {"view", view.ViewName, errors}.Where(Function(p) p <> ""))
    End Function

    Private Shared Function Rows(Of M)(Result As ActionResult, Text As Func(Of M, String)) As String
        ' Joins the grid model's rows with ","; a search that finds nothing gives the empty
        ' string.
        Return String.Join(",", CType(CType(Result, ViewResult).Model, GridModel(Of M)).Data.Select(Text))
    End Function

    Private Shared Function Elements(Result As ActionResult) As String
        Dim list As Object = CType(Result, PartialViewResult).Model
        ' Late-bound, because the list types differ: each element's Value is read by name, and
        ' Add, Modify and Delete are read from the model as Object. Unless all three are true, "
        ' (read only)" is appended, so an empty list the user may only read gives " (read only)"
        ' alone.
        Return String.Join(",", CType(list, ISettings_ElementList).Elements.Select(Function(e) CallByName(e, "Value", CallType.Get))) & If(list.Add AndAlso list.Modify AndAlso list.Delete, "", " (read only)")
    End Function

    <Fact>
    Public Sub Computers_CreateSearchShowEditDelete()
        Using domain As New SettingsDomain(db.Settings(False))
            Dim seen = domain.Run(AddressOf ComputerPages)
            ' The created record's ID is the last part of the first result, which is the redirect
            ' to its overview.
            Dim id = seen(0).Split("/"c).Last
            ' Create leads to the overview, Show and Edit to their views, and Update to Show.
            ' After Delete, Show of the removed ID leads to Index and the search is empty. The
            ' cancelled create also leads to Index and saves nothing.
            Assert.Equal({"Overview/" & id, "PC-W4", "view Details", "view", "Show/" & id, "PC-W4b SN-W4", "Index", "Index", "", "Index", ""}, seen)
        End Using
    End Sub

    Private Shared Function ComputerPages() As String()
        Dim form = Request(New ComputerController, "Description=PC-W4&SerialNumber=SN-W4&MacAddress=00-11-22-33-44-55")
        Dim created = form.Create(Bind(Of ComputerDetailsModel)(form), "Save")
        Dim id = CInt(CType(created, RedirectToRouteResult).RouteValues("id"))
        Dim edit = Request(New ComputerController, "ID=" & id & "&Description=PC-W4b&SerialNumber=SN-W4&MacAddress=00-11-22-33-44-55")
        Dim seen = {Said(created),
                    Rows(Of ComputerDetailsModel)(Request(New ComputerController)._Index("PC-W4"), Function(c) c.Description),
                    Said(Request(New ComputerController).Show(id)),
                    Said(Request(New ComputerController).Edit(id)),
                    Said(edit.Update(Bind(Of ComputerDetailsModel)(edit), "Save")),
                    Rows(Of ComputerDetailsModel)(Request(New ComputerController)._Index("PC-W4"), Function(c) c.Description & " " & c.SerialNumber),
                    Said(Request(New ComputerController).Delete(id)),
                    Said(Request(New ComputerController).Show(id)),
                    Rows(Of ComputerDetailsModel)(Request(New ComputerController)._Index("PC-W4"), Function(c) c.Description)}
        ' Posted with the resource text of the Cancel button, so the form is not saved and the
        ' last search still finds nothing.
        Dim cancelled = Request(New ComputerController, "Description=PC-W4c&SerialNumber=SN-W4c")
        Return seen.Concat({Said(cancelled.Create(Bind(Of ComputerDetailsModel)(cancelled), MyRes.MDTResources.Cancel)),
                            Rows(Of ComputerDetailsModel)(Request(New ComputerController)._Index("PC-W4"), Function(c) c.Description)}).ToArray
    End Function

    <Fact>
    Public Sub Locations_WithGateways()
        Using domain As New SettingsDomain(db.Settings(False))
            Dim seen = domain.Run(AddressOf LocationPages)
            Dim id = seen(0).Split("/"c).Last
            Assert.Equal({"Overview/" & id, "HQ-W5", "Show/" & id, "HQ-W5b", "Gateways", "Gateways", "10.5.0.1,10.5.1.1", "Gateways", "Gateways", "10.5.0.254", "Index", "Index", ""}, seen)
        End Using
    End Sub

    Private Shared Function LocationPages() As String()
        ' Create takes only the button; the location itself comes from the posted fields through
        ' the value provider.
        Dim created = Request(New LocationController, "ID=0&Location=HQ-W5").Create("Save")
        Dim id = CInt(CType(created, RedirectToRouteResult).RouteValues("id"))
        ' Requests the gateway list again on each call, so it shows the state at that point in the
        ' sequence.
        Dim gateways = Function() String.Join(",", CType(CType(Request(New GatewaysController).Index("Location", id), PartialViewResult).Model, Settings_GatwayListModel).Gateways.Select(Function(g) g.DefaultGateway))
        Return {Said(created),
                Rows(Of LocationDetailsModel)(Request(New LocationController)._Index("W5"), Function(l) l.Location),
                Said(Request(New LocationController, "ID=" & id & "&Location=HQ-W5b").Update("Save")),
                Rows(Of LocationDetailsModel)(Request(New LocationController)._Index("W5"), Function(l) l.Location),
                Said(Request(New GatewaysController).UpdateSequence("Location", id, New FormCollection, "", "10.5.0.1")),
                Said(Request(New GatewaysController).Create("Location", id, "10.5.1.1")),
                gateways(),
                Said(Request(New GatewaysController).Update("Location", id, "10.5.0.1", "10.5.0.254", "Save")),
                Said(Request(New GatewaysController).Delete("Location", id, "10.5.1.1")),
                gateways(),
                Said(Request(New LocationController).Delete(id)),
                Said(Request(New LocationController).Show(id)),
                Rows(Of LocationDetailsModel)(Request(New LocationController)._Index("W5"), Function(l) l.Location)}
    End Function

    <Fact>
    Public Sub MakeModels_CreateSearchEditDelete()
        Using domain As New SettingsDomain(db.Settings(False))
            Dim seen = domain.Run(AddressOf MakeModelPages)
            Dim id = seen(0).Split("/"c).Last
            Assert.Equal({"Overview/" & id, "Contoso W6", "view Details", "Show/" & id, "Show/" & id, "Contoso W6b", "Index", "Index", ""}, seen)
        End Using
    End Sub

    Private Shared Function MakeModelPages() As String()
        ' The model is posted in the field MModel, and the grid shows make and model joined by a
        ' space.
        Dim created = Request(New MakeModelController, "ID=0&Make=Contoso&MModel=W6").Create("Save")
        Dim id = CInt(CType(created, RedirectToRouteResult).RouteValues("id"))
        Return {Said(created),
                Rows(Of MakeModelDetailsModel)(Request(New MakeModelController)._Index("W6"), Function(m) m.Name),
                Said(Request(New MakeModelController).Show(id)),
                Said(Request(New MakeModelController, "ID=" & id & "&Make=Contoso&MModel=W6b").Update("Save")),
                Said(Request(New MakeModelController, "ID=" & id & "&Make=Other&MModel=W6c").Update(MyRes.MDTResources.Cancel)),
                Rows(Of MakeModelDetailsModel)(Request(New MakeModelController)._Index("W6"), Function(m) m.Name),
                Said(Request(New MakeModelController).Delete(id)),
                Said(Request(New MakeModelController).Show(id)),
                Rows(Of MakeModelDetailsModel)(Request(New MakeModelController)._Index("W6"), Function(m) m.Name)}
    End Function

    <Fact>
    Public Sub Roles_CreateSearchEditOverviewDelete()
        Using domain As New SettingsDomain(db.Settings(False))
            Dim seen = domain.Run(AddressOf RolePages)
            Dim id = seen(0).Split("/"c).Last
            Assert.Equal({"Overview/" & id, "view Role", "Admins-W14", "view Details", "Show/" & id, "Admins-W14b", "Role: Role Admins-W14b", "Index", "Index", ""}, seen)
        End Using
    End Sub

    Private Shared Function RolePages() As String()
        Dim created = Request(New RoleController, "ID=0&Role=Admins-W14").Create("Save")
        Dim id = CInt(CType(created, RedirectToRouteResult).RouteValues("id"))
        Dim overview = Function() CType(CType(Request(New RoleController).Overview(id), ViewResult).Model, OverviewModel)
        Return {Said(created),
                Said(Request(New RoleController, "ID=0&Role=").Create("Save")),
                Rows(Of RoleDetailsModel)(Request(New RoleController)._Index("W14"), Function(r) r.Role),
                Said(Request(New RoleController).Show(id)),
                Said(Request(New RoleController, "ID=" & id & "&Role=Admins-W14b").Update("Save")),
                Rows(Of RoleDetailsModel)(Request(New RoleController)._Index("W14"), Function(r) r.Role),
                overview().Controller & ": " & overview().Identity.Type & " " & overview().Identity.Name,
                Said(Request(New RoleController).Delete(id)),
                Said(Request(New RoleController).Show(id)),
                Rows(Of RoleDetailsModel)(Request(New RoleController)._Index("W14"), Function(r) r.Role)}
    End Function

    ''' <summary>The hierarchy shows each role with the roles it holds (Settings_Roles rows of Type R).</summary>
    <Fact>
    Public Sub RoleHierarchy_EachRoleWithTheRolesItHolds()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal("All-H14(Clients-H14(Office-H14)),Servers-H14", domain.Run(AddressOf RoleHierarchy))
        End Using
    End Sub

    Private Shared Function RoleHierarchy() As String
        Dim add = Function(Name As String) New RoleService().AddRole(New RoleDetailsModel With {.Role = Name}).ID
        ' These are the IDs of the two roles that hold others; Office-H14 and Servers-H14 hold
        ' none.
        Dim all = add("All-H14"), clients = add("Clients-H14")
        add("Office-H14")
        add("Servers-H14")
        Dim assigned As New Settings_RoleRepository(Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection))
        ' Type "R", then the holding role's ID, then the held role's name: All-H14 holds
        ' Clients-H14, which holds Office-H14.
        assigned.Add("R"c, all, "Clients-H14")
        assigned.Add("R"c, clients, "Office-H14")
        ' Declared first and assigned after, so the lambda can call itself on each role's held
        ' roles, sorted by name at every level.
        Dim tree As Func(Of List(Of RoleHierarchyModel), String) = Nothing
        tree = Function(Roles) String.Join(",", Roles.OrderBy(Function(r) r.RoleName).Select(Function(r) r.RoleName & If(r.Roles.Count > 0, "(" & tree(r.Roles) & ")", "")))
        Dim model = CType(CType(Request(New RoleController).Hierarchy(), ViewResult).Model, RoleHierarchyOverviewModel)
        ' Only the -H14 roles are kept. Clients-H14 and Office-H14 appear only nested under their
        ' holders, so the top level holds just the roles no other role holds.
        Return tree(model.Roles.Where(Function(r) r.RoleName.EndsWith("-H14")).ToList)
    End Function

    ''' <summary>A form the models refuse comes back to its view with the field in error, and nothing is saved.</summary>
    <Fact>
    Public Sub Validation_RefusedFormsComeBackUnsaved()
        Using domain As New SettingsDomain(db.Settings(False))
            ' A bad MAC and a missing identifier come back with MacAddress and AssetTag in error.
            ' An empty location name comes back with Location in error, and an empty model with
            ' both MModel and Model. The searches and the count of empty-named locations show that
            ' nothing was saved.
            Assert.Equal({"view MacAddress", "view AssetTag", "", "view Location", "0", "view MModel,Model", ""}, domain.Run(AddressOf RefusedForms))
        End Using
    End Sub

    Private Shared Function RefusedForms() As String()
        Dim badMac = Request(New ComputerController, "Description=PC-Bad&MacAddress=00-11-22-33-44")
        Dim nothingToFind = Request(New ComputerController, "Description=PC-Bad")
        Return {Said(badMac.Create(Bind(Of ComputerDetailsModel)(badMac), "Save")),
                Said(nothingToFind.Create(Bind(Of ComputerDetailsModel)(nothingToFind), "Save")),
                Rows(Of ComputerDetailsModel)(Request(New ComputerController)._Index("PC-Bad"), Function(c) c.Description),
                Said(Request(New LocationController, "ID=0&Location=").Create("Save")),
                CType(CType(Request(New LocationController)._Index(""), ViewResult).Model, GridModel(Of LocationDetailsModel)).Data.Count(Function(l) l.Location = "").ToString,
                Said(Request(New MakeModelController, "ID=0&Make=Contoso-Bad&MModel=").Create("Save")),
                Rows(Of MakeModelDetailsModel)(Request(New MakeModelController)._Index("Contoso-Bad"), Function(m) m.Name)}
    End Function

    <Fact>
    Public Sub IdentityOverviews_ShowTheIdentityAndItsRights()
        Using domain As New SettingsDomain(db.Settings(False))
            ' Each overview names its controller, the identity's type and name, and the Details
            ' access level as an integer, which is 15 for each of the three here.
            Assert.Equal({"Computer: Computer PC-W7 15", "Location: Location HQ-W7 15", "MakeModel: Make and model Contoso W7 15", "Location HQ-W7"}, domain.Run(AddressOf Overviews))
        End Using
    End Sub

    Private Shared Function Overviews() As String()
        Dim computer = New ComputerService().AddComputer(New ComputerDetailsModel With {.Description = "PC-W7", .AssetTag = "W7"})
        Dim location = New LocationService().AddLocation(New LocationDetailsModel With {.Location = "HQ-W7"})
        Dim makeModel = New MakeModelService().AddMakeModel(New MakeModelDetailsModel With {.Make = "Contoso", .Model = "W7"})
        Dim overview = Function(result As ActionResult)
                           Dim model = CType(CType(result, ViewResult).Model, OverviewModel)
                           Return model.Controller & ": " & model.Identity.Type & " " & model.Identity.Name & " " & CInt(model.AccessLevelSet.Details)
                       End Function
        ' The identity overview takes the type as a string and puts the type and name into
        ' ViewData.
        Dim identity = CType(Request(New IdentityController).Overview("Location", location.ID), ViewResult)
        Return {overview(Request(New ComputerController).Overview(computer.ID)),
                overview(Request(New LocationController).Overview(location.ID)),
                overview(Request(New MakeModelController).Overview(makeModel.ID)),
                identity.ViewData("IdentityType") & " " & identity.ViewData("IdentityName")}
    End Function

    <Fact>
    Public Sub Applications_AddSearchReorderReplaceRemove()
        Using domain As New SettingsDomain(db.Settings(False))
            ' Positions are 1-based. Before the reorder, Edit 1 gives "Office W8". After the
            ' reorder to {Reader},{Office}, Update 1 replaces Reader with Notepad and Delete 1
            ' removes Notepad, leaving {Office}. The catalog search "W8" returns the names in name
            ' order.
            Assert.Equal({"Applications", "Applications", "{Office},{Reader}", "Notepad W8,Office W8,Reader W8", "Office W8", "Applications", "{Reader},{Office}",
                          "Applications", "{Notepad},{Office}", "Applications", "{Office}"}, domain.Run(AddressOf ApplicationPages))
        End Using
    End Sub

    Private Shared Function ApplicationPages() As String()
        Dim list = Function() Elements(Request(New ApplicationsController).Index("Computer", 8))
        ' Elements[0] and Elements[1] give the new order. With the Save text as button and no new
        ' value, UpdateSequence stores this order.
        Dim reorder As New FormCollection From {{"Elements[0]", "{Reader}"}, {"Elements[1]", "{Office}"}}
        Return {Said(Request(New ApplicationsController).UpdateSequence("Computer", 8, New FormCollection, "", "{Office}")),
                Said(Request(New ApplicationsController).Create("Computer", 8, "{Reader}")),
                list(),
                Rows(Of ApplicationListModel)(Request(New ApplicationsController)._Search("MDT", "W8"), Function(a) a.ApplicationName),
                CType(CType(Request(New ApplicationsController).Edit("Computer", 8, 1), PartialViewResult).Model, Settings_ApplicationFormModel).Application,
                Said(Request(New ApplicationsController).UpdateSequence("Computer", 8, reorder, MyRes.MDTResources.Save, "")),
                list(),
                Said(Request(New ApplicationsController).Update("Computer", 8, 1, "Notepad W8", "{Notepad}", "Save")),
                list(),
                Said(Request(New ApplicationsController).Delete("Computer", 8, 1)),
                list()}
    End Function

    <Fact>
    Public Sub Administrators_AddReorderEditRemove()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"Administrators", "Administrators", "LAB\one,LAB\two", "Administrators", "LAB\two,LAB\one", "LAB\one", "Administrators", "Administrators", "LAB\three"}, domain.Run(AddressOf AdministratorPages))
        End Using
    End Sub

    Private Shared Function AdministratorPages() As String()
        Dim list = Function() Elements(Request(New AdministratorsController).Index("Role", 9))
        ' Here the Save text is also posted in the form under EditSequence, alongside the button
        ' argument.
        Dim reorder As New FormCollection From {{"EditSequence", MyRes.MDTResources.Save}, {"Elements[0]", "LAB\two"}, {"Elements[1]", "LAB\one"}}
        ' Worked: LAB\one and LAB\two are reordered to two, one. Edit 2 then shows LAB\one, Update
        ' 2 makes it LAB\three, and Delete 1 removes LAB\two, leaving LAB\three.
        Return {Said(Request(New AdministratorsController).UpdateSequence("Role", 9, New FormCollection, "", "LAB\one")),
                Said(Request(New AdministratorsController).Create("Role", 9, "LAB\two")),
                list(),
                Said(Request(New AdministratorsController).UpdateSequence("Role", 9, reorder, MyRes.MDTResources.Save, "")),
                list(),
                CType(CType(Request(New AdministratorsController).Edit("Role", 9, 2), PartialViewResult).Model, Settings_AdministratorFormModel).OldAdministrator,
                Said(Request(New AdministratorsController).Update("Role", 9, 2, "LAB\three", "Save")),
                Said(Request(New AdministratorsController).Delete("Role", 9, 1)),
                list()}
    End Function

    ''' <summary>A group's three settings (a text, a password, a list entry) saved and shown again; a setting of no category of the group stays unsaved.</summary>
    <Fact>
    Public Sub Settings_AGroupsSettingsSavedAndShownAgain()
        Using domain As New SettingsDomain(db.Settings(False))
            Assert.Equal({"Deploy W16: OSDComputerName,AdminPassword,KeyboardLocale", "Settings", "PC-W16|secret|0409:00000409|"}, domain.Run(AddressOf SettingsPages))
        End Using
    End Sub

    Private Shared Function SettingsPages() As String()
        Dim context As New MDTEntities(Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection))
        Dim list = New ListRepository(context).Add(New List With {.Name = "Keyboards W16"})
        For Each entry In {"0407:00000407", "0409:00000409"}
            Call New ListRepository(context).AddListEntry(New ListEntry With {.ListID = list.ID, .Text = entry, .Value = entry})
        Next
        Dim category = New CategoryRepository(context).Add("Names W16", "")
        ' Each setting's Type is stored as given: "-2", "-1", or the keyboard list's ID for the
        ' third setting.
        For Each setting In {({"OSDComputerName", "-2"}), ({"AdminPassword", "-1"}), ({"KeyboardLocale", list.ID.ToString})}
            Call New Settings_CategoryRepository(context).Add(New Settings_Category With {.CategoryID = category.ID, .Column_Name = setting(0), .Name = setting(0), .Type = setting(1)})
        Next
        Dim group = New GroupRepository(context).Add("Deploy W16", "")
        ' Adds the category to the group, so the group's page shows the category's three settings.
        Call New GroupRepository(context).AddCategory(group.ID, category.ID)
        Dim shown = Function() CType(CType(Request(New SettingsController).Index("Computer", 16, group.ID), PartialViewResult).Model, SettingsModel)
        Dim model = shown()
        ' KeyboardLocale is posted twice, first empty and then with a value, and only the value is
        ' shown again. JoinDomain belongs to no category of the group.
        Dim values As New FormCollection From {{"OSDComputerName", "PC-W16"}, {"AdminPassword", "secret"}, {"KeyboardLocale", ""}, {"KeyboardLocale", "0409:00000409"}, {"JoinDomain", "W16"}}
        Dim saved = Said(Request(New SettingsController).Update("Computer", 16, group.ID, values, "Save"))
        Dim again = shown().Settings
        Return {model.Group.Name & ": " & String.Join(",", model.Group.Categories_Groups.Single.Category.Settings_Categories.OrderBy(Function(c) c.Sequence).Select(Function(c) c.Column_Name)),
                saved, String.Join("|", {again("OSDComputerName"), again("AdminPassword"), again("keyboardlocale"), again("JoinDomain")})}
    End Function

    <Fact>
    Public Sub Roles_AddFromTheAvailableReorderChangeRemove()
        Using domain As New SettingsDomain(db.Settings(False))
            ' Available roles come out sorted by name, and assigned ones leave that list, so after
            ' Web W16 and SQL W16 are added only File W16 remains. After the reorder, Edit 2 gives
            ' Web W16, Update 2 makes it File W16, and Delete 1 removes SQL W16.
            Assert.Equal({"File W16,SQL W16,Web W16", "Roles", "Roles", "Web W16,SQL W16", "File W16", "Roles", "SQL W16,Web W16", "Web W16", "Roles", "SQL W16,File W16", "Roles", "File W16"}, domain.Run(AddressOf IdentityRolePages))
        End Using
    End Sub

    Private Shared Function IdentityRolePages() As String()
        For Each name In {"Web W16", "SQL W16", "File W16"}
            Call New RoleService().AddRole(New RoleDetailsModel With {.Role = name})
        Next
        Dim list = Function() Elements(Request(New RolesController).Index("Computer", 16))
        Dim available = Function() String.Join(",", CType(CType(Request(New RolesController).Index("Computer", 16), PartialViewResult).Model, Settings_RoleListModel).AvailableRoles.Select(Function(r) r.Text).Where(Function(r) r.EndsWith("W16")))
        Dim reorder As New FormCollection From {{"Elements[0]", "SQL W16"}, {"Elements[1]", "Web W16"}}
        Return {available(),
                Said(Request(New RolesController).UpdateSequence("Computer", 16, New FormCollection, "", "Web W16")),
                Said(Request(New RolesController).Create("Computer", 16, "SQL W16")),
                list(),
                available(),
                Said(Request(New RolesController).UpdateSequence("Computer", 16, reorder, MyRes.MDTResources.Save, "")),
                list(),
                CType(CType(Request(New RolesController).Edit("Computer", 16, 2), PartialViewResult).Model, Settings_RoleFormModel).OldRole,
                Said(Request(New RolesController).Update("Computer", 16, 2, "File W16", "Save")),
                list(),
                Said(Request(New RolesController).Delete("Computer", 16, 1)),
                list()}
    End Function

    <Fact>
    Public Sub ADSitesOfALocation_AndTheOUPicker()
        Using domain As New SettingsDomain(db.Settings(False, "LdapServer", If(Environment.GetEnvironmentVariable("LdapServer"), "127.0.0.1:3890")))
            Assert.Equal({"ADSites", "Branch", "Branch", "ADSites", "HQ", "ADSites", "",
                          "Domain Controllers,Servers,Workstations", "Berlin:OU=Berlin,OU=Workstations,DC=selravik,DC=test,Hamburg:OU=Hamburg,OU=Workstations,DC=selravik,DC=test"}, domain.Run(AddressOf SitesAndOUs))
        End Using
    End Sub

    Private Shared Function SitesAndOUs() As String()
        Dim location = New LocationService().AddLocation(New LocationDetailsModel With {.Location = "HQ-W10"}).ID
        Dim sites = Function() String.Join(",", CType(CType(Request(New ADSitesController).Index("Location", location), PartialViewResult).Model, Settings_ADSiteListModel).ADSites.Select(Function(s) s.ADSite))
        ' With an empty path, _GetOUs lists the top OUs. With an OU's distinguished name, it lists
        ' the OUs under it, and each Value is the child's distinguished name.
        Dim ous = Function(Path As String) CType(CType(New ADController()._GetOUs(Path, Nothing), JsonResult).Data, List(Of Telerik.Web.Mvc.UI.TreeViewItemModel))
        ' The new site is read from the field NewADSite-input, and Update names the old site in
        ' OldADSite. The search "Bra" finds the fixture's Branch site.
        Return {Said(Request(New ADSitesController).UpdateSequence("Location", location, New FormCollection From {{"NewADSite-input", "Branch"}}, "", Nothing)),
                sites(),
                String.Join(",", CType(CType(Request(New ADSitesController)._GetSites("Bra"), JsonResult).Data, SelectList).Select(Function(s) s.Text)),
                Said(Request(New ADSitesController).Update("Location", location, New FormCollection From {{"OldADSite", "Branch"}, {"NewADSite-input", "HQ"}}, "Save")),
                sites(),
                Said(Request(New ADSitesController).Delete("Location", location, "HQ")),
                sites(),
                String.Join(",", ous("").Select(Function(o) o.Text).OrderBy(Function(t) t)),
                String.Join(",", ous("OU=Workstations,DC=selravik,DC=test").Select(Function(o) o.Text & ":" & o.Value).OrderBy(Function(t) t))}
    End Function

    ''' <summary>
    ''' Routing matches the part after "~" of AppRelativeCurrentExecutionFilePath, plus PathInfo.
    ''' GetVirtualPath gives a path from "/", the ApplicationPath, so "~" &amp; Url is the
    ''' app-relative form that routing expects.
    ''' </summary>
    Private Class PathRequest
        Inherits HttpRequestBase
        Public Url As String
        Public Overrides ReadOnly Property ApplicationPath As String = "/"
        Public Overrides ReadOnly Property PathInfo As String = ""
        Public Overrides ReadOnly Property AppRelativeCurrentExecutionFilePath As String
            Get
                Return "~" & Url
            End Get
        End Property
    End Class

    Private Class PathResponse
        Inherits HttpResponseBase
        ''' <summary>
        ''' Returns the path unchanged, so the generated address is exactly what the routes build.
        ''' </summary>
        Public Overrides Function ApplyAppPathModifier(virtualPath As String) As String
            Return virtualPath
        End Function
    End Class

    Private Class Addressed
        Inherits HttpContextBase
        ''' <summary>
        ''' Kept as a typed field so the test can set Url; it is the same object that Request
        ''' returns.
        ''' </summary>
        Public ReadOnly Path As New PathRequest
        Public Overrides ReadOnly Property Request As HttpRequestBase = Path
        Public Overrides ReadOnly Property Response As HttpResponseBase = New PathResponse
    End Class

    ''' <summary>
    ''' The lists' other actions redirect to them by route name; the address leads back to the list
    ''' of the same identity.
    ''' </summary>
    <Fact>
    Public Sub ListRoutes_LeadBackToTheList()
        Dim routes As New RouteCollection
        MvcApplication.RegisterRoutes(routes)
        Dim http As New Addressed
        For Each list In {"Applications", "Administrators", "Gateways", "ADSites", "Settings", "Roles", "Packages"}
            Dim from As New RouteData
            from.Values("controller") = list
            from.Values("action") = "UpdateSequence"
            ' Uses the route named after the list, with an identity type and ID, and puts the
            ' generated address into the fake request.
            http.Path.Url = routes.GetVirtualPath(New RequestContext(http, from), list, New RouteValueDictionary From {{"IdentityType", "Location"}, {"IdentityID", 3}}).VirtualPath
            Dim target = routes.GetRouteData(http).Values
            ' Matching that address again must give the list's Index for Location 3, for each of
            ' the seven lists.
            Assert.Equal(list & " Index Location 3", String.Join(" ", target("controller"), target("action"), target("IdentityType"), target("IdentityID")))
        Next
    End Sub

    ''' <summary>With enhanced security on, a user the database doesn't know is sent to NoAccess.</summary>
    <Fact>
    Public Sub EnhancedSecurity_UnknownUserIsSentToNoAccess()
        Using domain As New SettingsDomain(db.Settings(True))
            Assert.Equal({"Home/NoAccess", "Home/NoAccess", "Home/NoAccess", "Home/NoAccess", "Home/NoAccess", "Home/NoAccess"}, domain.Run(AddressOf Stranger))
        End Using
    End Sub

    Private Shared Function Stranger() As String()
        ' The unknown user is sent to NoAccess from the page, the grid's data action, an edit, and
        ' each child list's actions.
        Return {Said(Request(New ComputerController, Name:="LAB\nobody").Index()),
                Said(Request(New ComputerController, Name:="LAB\nobody")._Index("")),
                Said(Request(New LocationController, Name:="LAB\nobody").Edit(1)),
                Said(Request(New ApplicationsController, Name:="LAB\nobody").Index("Computer", 1)),
                Said(Request(New GatewaysController, Name:="LAB\nobody").Create("Location", 1, "10.0.0.1")),
                Said(Request(New AdministratorsController, Name:="LAB\nobody").Delete("Computer", 1, 1))}
    End Function

    ''' <summary>A user whose role reads computers sees them but is sent to NoAccess to change them.</summary>
    <Fact>
    Public Sub EnhancedSecurity_ReadOnlyUserSeesButCannotChange()
        Using domain As New SettingsDomain(db.Settings(True))
            Assert.Equal({"view", "Home/NoAccess", "Home/NoAccess", "Home/NoAccess", " (read only)", "Home/NoAccess",
                          "view", "Home/NoAccess", " (read only)", "Home/NoAccess", " (read only)", "Home/NoAccess"}, domain.Run(AddressOf Reader))
        End Using
    End Sub

    Private Shared Function Reader() As String()
        ' Viewing works: the computer page and the settings page return views, and the lists come
        ' back empty and read only. Each New, Edit, Delete, Create, Update or UpdateSequence leads
        ' to NoAccess.
        Return {Said(Request(New ComputerController, Name:="LAB\carol").Index()),
                Said(Request(New ComputerController, Name:="LAB\carol").[New]()),
                Said(Request(New ComputerController, Name:="LAB\carol").Edit(1)),
                Said(Request(New ComputerController, Name:="LAB\carol").Delete(1)),
                Elements(Request(New ApplicationsController, Name:="LAB\carol").Index("Computer", 1)),
                Said(Request(New ApplicationsController, Name:="LAB\carol").Create("Computer", 1, "{Office}")),
                Said(Request(New SettingsController, Name:="LAB\carol").Index("Computer", 1)),
                Said(Request(New SettingsController, Name:="LAB\carol").Update("Computer", 1, 1, New FormCollection From {{"OSDComputerName", "PC-carol"}}, "Save")),
                Elements(Request(New RolesController, Name:="LAB\carol").Index("Computer", 1)),
                Said(Request(New RolesController, Name:="LAB\carol").UpdateSequence("Computer", 1, New FormCollection, "", "Any role")),
                Elements(Request(New PackagesController, Name:="LAB\carol").Index("Computer", 1)),
                Said(Request(New PackagesController, Name:="LAB\carol").UpdateSequence("Computer", 1, New FormCollection From {{"Elements[0]", "PS100001:Office Install"}}, MyRes.MDTResources.Save, ""))}
    End Function

End Class
