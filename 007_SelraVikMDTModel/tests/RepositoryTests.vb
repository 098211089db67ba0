Imports SelraVik.MDT.Model
Imports Xunit

''' <summary>
''' The repositories through MDTEntities against a database made by the MDT scripts. Each check
''' reads back through a fresh context, so it sees what reached the database.
''' </summary>
Public Class RepositoryTests
    Implements IClassFixture(Of MDTDatabase)

    ''' <summary>
    ''' The xUnit class fixture gives every test in the class one shared MDTDatabase, so rows
    ''' persist between tests; the tests keep apart by using their own type letters, IDs and names.
    ''' </summary>
    Private ReadOnly db As MDTDatabase

    Sub New(db As MDTDatabase)
        Me.db = db
    End Sub

    ''' <summary>
    ''' Elsewhere this is written without parentheses, as in New ComputerRepository(Context); each
    ''' use still calls it and opens a new context.
    ''' </summary>
    Private Function Context() As MDTEntities
        Return New MDTEntities(db.EntityConnectionString)
    End Function

    <Fact>
    Public Sub Computers_AddUpdateDelete()
        ' This repository is built from the connection string and makes its own context; an ID
        ' above zero shows that the database assigned the key.
        Dim added = New ComputerRepository(db.EntityConnectionString).Add(New ComputerIdentity With {.Description = "PC01", .MacAddress = "00:11:22:33:44:55"})
        Assert.True(added.ID > 0)

        Dim repository As New ComputerRepository(Context)
        ' The update object leaves MacAddress unset; the Null check below shows that the stored
        ' address is replaced rather than kept.
        repository.Update(New ComputerIdentity With {.ID = added.ID, .Description = "PC02", .SerialNumber = "SN1"})
        Dim stored = New ComputerRepository(Context).Get(added.ID)
        Assert.Equal("PC02", stored.Description)
        Assert.Equal("SN1", stored.SerialNumber)
        Assert.Null(stored.MacAddress)

        ' Delete reports True once; after that, Get gives Nothing and a second Delete gives False.
        Assert.True(New ComputerRepository(Context).Delete(added.ID))
        Assert.Null(New ComputerRepository(Context).Get(added.ID))
        Assert.False(New ComputerRepository(Context).Delete(added.ID))
    End Sub

    <Fact>
    Public Sub Locations_WithGatewaysAndADSites()
        Dim location = New LocationRepository(Context).Add(New LocationIdentity With {.Location = "Head office"})
        Dim gateways As New Settings_GatewayRepository(Context)
        gateways.Add(location.ID, "10.0.0.1")
        gateways.Add(location.ID, "10.0.1.1")
        gateways.Edit(location.ID, "10.0.0.1", "10.0.0.254")
        ' A gateway edited to one the location already has leaves both as they were.
        gateways.Edit(location.ID, "10.0.1.1", "10.0.0.254")
        ' A location ID of 0 is refused, and Add returns Nothing.
        Assert.Null(gateways.Add(0, "10.9.9.9"))
        ' The site is registered first and is then assigned to the location by that same name.
        Call New ADSiteRepository(Context).Add(New ADSite With {.SiteName = "Site-" & location.ID, .Location = "HQ"})
        Call New Settings_ADSiteRepository(Context).Add(location.ID, "Site-" & location.ID)

        Dim stored = New LocationRepository(Context).Get(location.ID)
        Assert.Equal({"10.0.0.254", "10.0.1.1"}, stored.LocationIdentity_DefaultGateway.Select(Function(g) g.DefaultGateway).OrderBy(Function(g) g))
        Assert.Equal("Site-" & location.ID, stored.LocationIdentity_ADSites.Single.ADSite)
        ' A newly added site reads Hide as False.
        Assert.False(New ADSiteRepository(Context).Get("Site-" & location.ID).Hide)

        ' Removing the same gateway twice gives True, then False.
        Assert.True(New Settings_GatewayRepository(Context).Delete(location.ID, "10.0.1.1"))
        Assert.False(New Settings_GatewayRepository(Context).Delete(location.ID, "10.0.1.1"))
        Assert.True(New LocationRepository(Context).Delete(location.ID))
        ' With the location gone, Get finds no gateways for its ID.
        Assert.Empty(New Settings_GatewayRepository(Context).Get(location.ID))
    End Sub

    <Fact>
    Public Sub MakeModels_AddUpdateDelete()
        Dim added = New MakeModelRepository(Context).Add(New MakeModelIdentity With {.Make = "Contoso", .Model = "M1"})
        ' Update is matched by ID and changes the model from M1 to M2.
        Call New MakeModelRepository(Context).Update(New MakeModelIdentity With {.ID = added.ID, .Make = "Contoso", .Model = "M2"})
        Assert.Equal("M2", New MakeModelRepository(Context).Get(added.ID).Model)
        Assert.True(New MakeModelRepository(Context).Delete(added.ID))
        Assert.Null(New MakeModelRepository(Context).Get(added.ID))
    End Sub

    <Fact>
    Public Sub Roles_HierarchyAndAvailableRoles()
        Dim roles As New RoleRepository(Context)
        ' The apostrophe checks that a quote in a role name survives both the add and the
        ' hierarchy query.
        Dim parent = roles.Add(New RoleIdentity With {.Role = "Parent'Role"})
        Dim child = roles.Add(New RoleIdentity With {.Role = "ChildRole"})
        Dim other = roles.Add(New RoleIdentity With {.Role = "OtherRole"})
        ' Assigns ChildRole, by name, under the parent for type R.
        Call New Settings_RoleRepository(Context).Add("R"c, parent.ID, "ChildRole")

        Dim root = New RoleRepository(Context).GetRoleHierarchy().Single(Function(r) r.RoleID = parent.ID)
        ' The child appears as the parent's only sub-role, at Level 1.
        Assert.Equal(child.ID, root.Roles.Single.RoleID)
        Assert.Equal(1, root.Roles.Single.Level)

        ' A role cannot take itself or the roles it is already assigned under.
        Dim available = New RoleRepository(Context).GetAvailable("R", child.ID).Select(Function(r) r.ID).ToList
        Assert.Contains(other.ID, available)
        Assert.DoesNotContain(child.ID, available)
        Assert.DoesNotContain(parent.ID, available)

        ' Deleting a role also removes its assignments under other roles.
        Assert.True(New RoleRepository(Context).Delete(child.ID))
        Assert.Empty(New Settings_RoleRepository(Context).Get("R"c, parent.ID))
    End Sub

    <Fact>
    Public Sub Settings_CustomColumnsAndValues()
        Dim computer = New ComputerRepository(Context).Add(New ComputerIdentity With {.Description = "PC-Settings"})
        Dim settings As New Settings_Repository(Context)
        ' Create adds the setting as a new column and returns True; Get() then lists it among the
        ' setting names.
        Assert.True(settings.Create("CustomSetting1"))
        Assert.Contains("CustomSetting1", New Settings_Repository(Context).Get())

        ' Reading a computer's settings first creates its core settings row.
        Dim values = New Settings_Repository(Context).Get("C"c, computer.ID).ToList
        ' A new computer's OSInstall reads YES, the value its new core settings row starts with.
        Assert.Equal("YES", values.Single(Function(s) s.Name = "OSInstall").Value)
        ' The core settings row is keyed by the type letter C and the computer ID.
        Assert.Equal("YES", Context.CoreSettings.Single(Function(s) s.Type = "C" And s.Id = computer.ID).OSInstall)

        ' A single edit writes both a custom setting and a core setting; the apostrophe in the
        ' value checks that quotes are stored as given.
        Call New Settings_Repository(Context).Edit("C"c, computer.ID, New List(Of SimpleSetting) From {New SimpleSetting With {.Name = "CustomSetting1", .Value = "O'Value"}, New SimpleSetting With {.Name = "OSInstall", .Value = "NO"}})
        values = New Settings_Repository(Context).Get("C"c, computer.ID).ToList
        Assert.Equal("O'Value", values.Single(Function(s) s.Name = "CustomSetting1").Value)
        Assert.Equal("NO", values.Single(Function(s) s.Name = "OSInstall").Value)
        ' The settings views were refreshed, so they show the new column.
        Assert.Equal("O'Value", Context.ExecuteStoreQuery(Of String)("SELECT [CustomSetting1] FROM [dbo].[ComputerSettings] WHERE [ID] = " & computer.ID).Single)
    End Sub

    <Fact>
    Public Sub Applications_SynchronizeAndAssign()
        Dim apps As New ApplicationRepository(Context)
        ' The first import adds both applications.
        apps.SynchronizeApplications(New List(Of Application) From {
            New Application With {.ApplicationID = "{A1}", .Name = "Office", .enable = True},
            New Application With {.ApplicationID = "{A2}", .Name = "Reader", .enable = True}})
        ' Assignments for type C and ID 7 take sequences 1 and 2 in the order they are added.
        Call New Settings_ApplicationRepository(Context).Add("C"c, 7, "{A1}")
        Call New Settings_ApplicationRepository(Context).Add("C"c, 7, "{A2}")
        Assert.Equal({1, 2}, New Settings_ApplicationRepository(Context).Get("C"c, 7).Select(Function(a) a.Sequence).OrderBy(Function(s) s))

        ' A later import updates the known application and removes the one no longer there, with
        ' its assignments.
        Call New ApplicationRepository(Context).SynchronizeApplications(New List(Of Application) From {
            New Application With {.ApplicationID = "{A2}", .Name = "Reader 2", .enable = False}})
        ' Only Reader 2 remains, with enable now False, and the assignment of {A1} is gone.
        Dim stored = New ApplicationRepository(Context).Get().ToList
        Assert.Equal("Reader 2", stored.Single.Name)
        Assert.False(stored.Single.enable)
        Assert.Equal("{A2}", New Settings_ApplicationRepository(Context).Get("C"c, 7).Single.Applications)

        ' Two new entries with the same ID can't both be stored, and the import says so.
        Assert.StartsWith("Error importing Applications", New ApplicationRepository(Context).SynchronizeApplications(New List(Of Application) From {
            New Application With {.ApplicationID = "{A3}", .Name = "Viewer"}, New Application With {.ApplicationID = "{A3}", .Name = "Viewer"}}, True))
    End Sub

    <Fact>
    Public Sub Packages_AddEditDelete()
        Dim packages As New Settings_PackageRepository(Context)
        ' Two packages for type L and ID 3 take sequences 1 and 2.
        packages.Add("L"c, 3, "PKG00001:Install")
        packages.Add("L"c, 3, "PKG00002:Install")
        ' Edit replaces the package at sequence 2.
        Call New Settings_PackageRepository(Context).Edit("L"c, 3, 2, "PKG00003:Install")
        Assert.Equal("PKG00003:Install", New Settings_PackageRepository(Context).Get("L"c, 3, 2).Packages)
        Assert.True(New Settings_PackageRepository(Context).Delete("L"c, 3, 1))
        ' Sequences are not renumbered: after sequence 1 is deleted, the remaining package keeps
        ' 2.
        Assert.Equal({2}, New Settings_PackageRepository(Context).Get("L"c, 3).Select(Function(p) p.Sequence))
    End Sub

    <Fact>
    Public Sub Administrators_SequenceGrowsPastGaps()
        Dim admins As New Settings_AdministratorRepository(Context)
        admins.Add("M"c, 4, "DOMAIN\a")
        admins.Add("M"c, 4, "DOMAIN\b")
        Assert.True(New Settings_AdministratorRepository(Context).Delete("M"c, 4, 1))
        ' After sequence 1 is deleted only 2 is in use, yet the next administrator gets 3, so a
        ' freed sequence is not reused.
        Assert.Equal(3, New Settings_AdministratorRepository(Context).Add("M"c, 4, "DOMAIN\c").Sequence)
        ' An ID of 0 makes Add return Nothing.
        Assert.Null(New Settings_AdministratorRepository(Context).Add("M"c, 0, "DOMAIN\d"))
        Assert.Equal({"DOMAIN\b", "DOMAIN\c"}, New Settings_AdministratorRepository(Context).Get("M"c, 4).OrderBy(Function(a) a.Sequence).Select(Function(a) a.Administrators))
    End Sub

    <Fact>
    Public Sub CategoriesGroupsAndLists()
        Dim list = New ListRepository(Context).Add(New List With {.Name = "OS", .Multiple = False})
        Dim lists As New ListRepository(Context)
        lists.AddListEntry(New ListEntry With {.ListID = list.ID, .Text = "Windows", .Value = "WIN"})
        ' The second entry gets Sequence 2; its unset Value is later read back as an empty string.
        Assert.Equal(2, lists.AddListEntry(New ListEntry With {.ListID = list.ID, .Text = "Linux"}).Sequence)

        Dim category = New CategoryRepository(Context).Add("Basics", "Basic settings")
        ' Adding a category name that already exists returns the existing category rather than a
        ' second one.
        Assert.Equal(category.ID, New CategoryRepository(Context).Add("Basics", "other").ID)
        ' Type is given as the list's ID; the stored setting reads back with Type List and that
        ' ListID.
        Dim setting = New Settings_CategoryRepository(Context).Add(New Settings_Category With {.CategoryID = category.ID, .Column_Name = "OSInstall", .Type = list.ID.ToString})
        Assert.Equal("List", setting.Type)

        Dim group = New GroupRepository(Context).Add("Helpdesk", "")
        ' Adding the same category twice keeps one link at Sequence 1; the Single call below would
        ' fail if a second link existed.
        Assert.Equal(1, New GroupRepository(Context).AddCategory(group.ID, category.ID).Sequence)
        Assert.Equal(1, New GroupRepository(Context).AddCategory(group.ID, category.ID).Sequence)
        Dim stored = New GroupRepository(Context).Get(group.ID)
        Dim linked = stored.Categories_Groups.Single.Category.Settings_Categories.Single
        Assert.Equal(list.ID, linked.ListID)
        Assert.Equal({"WIN", ""}, linked.List.ListEntries.OrderBy(Function(e) e.Sequence).Select(Function(e) e.Value))
        ' A category that is already in the group is not offered again.
        Assert.DoesNotContain(category.ID, New CategoryRepository(Context).GetAvailable(group.ID).Select(Function(c) c.ID))

        ' Deleting the group moves its access roles to the remaining group with the lowest ID.
        Dim role = New AccessRoleRepository(Context).Add(New AccessRole With {.GroupID = group.ID})
        Call New GroupRepository(Context).Delete(group.ID)
        Assert.Null(New GroupRepository(Context).Get(group.ID))
        Assert.Equal(Context.Groups.Min(Function(g) g.ID), New AccessRoleRepository(Context).Get(role.ID).GroupID)

        Call New CategoryRepository(Context).Delete(category.ID)
        Call New ListRepository(Context).Delete(list.ID)
        Assert.Null(New CategoryRepository(Context).Get(category.ID))
        Assert.Null(New ListRepository(Context).Get(list.ID))
    End Sub

    <Fact>
    Public Sub AccessRolesAndMembers()
        Dim user = New UserRepository(Context).Add(New User With {.Username = "DOMAIN\member", .IsAdmin = False})
        Dim roles As New AccessRoleRepository(Context)
        ' No name is given here; the repository supplies one that starts with AccessRole.
        Dim role = roles.Add(New AccessRole With {.Type = "C", .Details = 1, .GroupID = Context.Groups.Min(Function(g) g.ID)})
        Assert.StartsWith("AccessRole", role.Name)
        Assert.Equal(False, role.Default)

        Dim members As New AccessRoleMemberRepository(Context)
        ' The membership is for instance 5 only; SaveChanges on the same repository writes it
        ' before the checks below.
        members.AddAccessRoleMember(role.ID, user.ID, 5)
        members.SaveChanges()
        ' The role applies to the user for instance 5 but not for instance 6.
        Assert.Contains(role.ID, New AccessRoleRepository(Context).Get("C", 5, user.ID).Select(Function(r) r.ID).ToList)
        Assert.DoesNotContain(role.ID, New AccessRoleRepository(Context).Get("C", 6, user.ID).Select(Function(r) r.ID).ToList)

        ' A membership for all instances (0) replaces the per-instance ones.
        members = New AccessRoleMemberRepository(Context)
        members.AddAccessRoleMember(role.ID, user.ID, 0)
        members.SaveChanges()
        Assert.Equal({0}, New AccessRoleMemberRepository(Context).GetByUser(user.ID).Select(Function(m) m.Instance.Value))
        ' With instance 0, the role now also applies for instance 6.
        Assert.Contains(role.ID, New AccessRoleRepository(Context).Get("C", 6, user.ID).Select(Function(r) r.ID).ToList)

        Assert.True(New AccessRoleRepository(Context).Delete(role.ID))
        ' Deleting the role also removed the user's memberships.
        Assert.Empty(New AccessRoleMemberRepository(Context).GetByUser(user.ID))
        ' Both repositories reject a user ID of 0 with ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() New AccessRoleMemberRepository(Context).GetByUser(0))
        Assert.Throws(Of ArgumentException)(Function() New AccessRoleRepository(Context).GetByUser(0))
    End Sub

    <Fact>
    Public Sub Users_FindByNameUpdateDelete()
        Dim user = New UserRepository(Context).Add(New User With {.Username = "DOMAIN\jdoe", .Lastname = "Doe"})
        Dim users As New UserRepository(Context)
        Dim stored = users.Get("DOMAIN\jdoe")
        ' The user is changed on the entity that this repository's context already tracks, and is
        ' then passed to Update.
        stored.IsAdmin = True
        users.Update(stored)
        Assert.True(New UserRepository(Context).Get(user.ID).IsAdmin)
        Assert.True(New UserRepository(Context).Delete("DOMAIN\jdoe"))
        Assert.Null(New UserRepository(Context).Get("DOMAIN\jdoe"))
        ' After the delete by name, a delete by the same user's ID finds nothing and gives False.
        Assert.False(New UserRepository(Context).Delete(user.ID))
    End Sub

    <Fact>
    Public Sub SCCMSites_AddUpdateDelete()
        Dim site = New SCCMSiteRepository(Context).Add(New SCCMSite With {.SiteCode = "P01", .ServerName = "sccm01", .IntegratedSecurity = False})
        ' Without a user name the site falls back to integrated security.
        Assert.True(New SCCMSiteRepository(Context).Get("P01").IntegratedSecurity)
        ' Update finds the site by SiteCode rather than by ID, and returns a result that is not
        ' Nothing.
        Assert.NotNull(New SCCMSiteRepository(Context).Update(New SCCMSite With {.SiteCode = "P01", .ServerName = "sccm02", .Username = "u", .Updated = Now}))
        Dim updated = New SCCMSiteRepository(Context).Get("P01")
        Assert.Equal("sccm02", updated.ServerName)
        Assert.True(updated.DBIntegratedSecurity)
        ' Deleting by site code gives True, then False once the site is gone.
        Assert.True(New SCCMSiteRepository(Context).Delete("P01"))
        Assert.False(New SCCMSiteRepository(Context).Delete("P01"))
    End Sub

    <Fact>
    Public Sub EmptyConnectionString_LeavesRepositoryWithoutContext()
        Dim computers As New ComputerRepository("")
        ' The cast picks the String constructor; a bare Nothing would match both the String
        ' overload and the MDTEntities overload.
        Dim roles As New RoleRepository(CType(Nothing, String))
        ' An empty or Nothing connection string leaves the repositories without a context, so
        ' their first query throws.
        Assert.Throws(Of NullReferenceException)(Function() computers.Get())
        Assert.Throws(Of NullReferenceException)(Function() roles.Get())
    End Sub

End Class
