Imports System.Data.SqlClient
Imports SelraVik.Deployment.MDT
Imports Xunit

''' <summary>
''' The fixture shares one MDTDatabase among all tests in this class. Each test builds its own
''' Controller on it, so tests use distinct identifiers to avoid clashing.
''' </summary>
Public Class ControllerTests
    Implements IClassFixture(Of MDTDatabase)

    Private ReadOnly MDT As Controller
    Private ReadOnly ConnectionString As String

    Sub New(Database As MDTDatabase)
        ConnectionString = Database.ConnectionString
        MDT = New Controller(ConnectionString)
    End Sub

    <Fact>
    Sub Computers_AddFindUpdateDelete()
        ' Nothing is accepted for the asset tag and UUID. The same ID comes back whether the
        ' computer is looked up by MAC or searched by serial number.
        Dim id = MDT.AddComputer("SN-1", Nothing, "00:11:22:33:44:01", Nothing, "first")
        Assert.True(id > 0)
        Assert.Equal(id, MDT.GetComputerID("", "", "00:11:22:33:44:01", ""))
        Assert.Equal(id, MDT.SearchComputerID("SN-1"))

        ' Updates return the number of rows changed. UpdateComputer finds the row from the asset
        ' tag alone.
        Assert.Equal(1, MDT.UpdateComputerByID(id, "SN-1", "AT-1", "00:11:22:33:44:01", "", "renamed"))
        Assert.Equal(1, MDT.UpdateComputer("", "AT-1", "", "", "again"))
        Dim found = MDT.GetComputer(id)
        Assert.Equal({"SN-1", "AT-1", "again"}, {found.SerialNumber, found.AssetTag, found.Description})
        Assert.Contains(MDT.GetComputers, Function(c) c.ID = id)

        ' An identity holding only the ID is enough to delete. Afterwards, lookup by serial number
        ' gives 0.
        Assert.Equal(1, MDT.DeleteComputer(New ComputerIdentity With {.ID = id}))
        Assert.Equal(0, MDT.GetComputerID("SN-1", "", "", ""))
    End Sub

    <Fact>
    Sub Locations_WithDefaultGateways()
        Dim id = MDT.AddLocation(New LocationIdentity With {.Location = "Oslo"})
        ' AddDefaultGateway returns the affected count as the string "1". Gateways come back in
        ' the order they were added.
        Assert.Equal("1", MDT.AddDefaultGateway(id, "10.0.0.1"))
        MDT.AddDefaultGateway(id, "10.0.1.1")
        Assert.Equal(1, MDT.UpdateLocation(id, "Bergen"))

        Dim location = MDT.GetLocation(id)
        Assert.Equal("Bergen", location.Location)
        Assert.Equal({"10.0.0.1", "10.0.1.1"}, location.DefaultGateways.Select(Function(g) g.DefaultGateway))
        Assert.Equal(2, MDT.GetLocations.Single(Function(l) l.ID = id).DefaultGateways.Count)
        Assert.Equal(id, MDT.GetLocationID("Bergen"))

        ' A gateway is deleted by its address alone.
        MDT.DeleteDefaultGateway("10.0.1.1")
        Assert.Single(MDT.GetDefaultGatewaysForLocation(id))
        ' Deleting the location also removes its gateways.
        Assert.Equal("1", MDT.DeleteLocationByID(id))
        Assert.Empty(MDT.GetDefaultGateways.Where(Function(g) g.LocationID = id))
    End Sub

    <Fact>
    Sub MakeModels_AddFindUpdateDelete()
        Dim id = MDT.AddMakeModel("Contoso", "X1")
        Assert.Equal(id, MDT.GetMakeModelID(New MakeModelIdentity With {.Make = "Contoso", .Model = "X1"}))
        Assert.Equal(1, MDT.UpdateMakeModel(id, "Contoso", "X2"))
        Assert.Equal("X2", MDT.GetMakeModel(id).Model)
        Assert.Contains(MDT.GetMakeModels, Function(m) m.ID = id AndAlso m.Make = "Contoso")
        Assert.Equal(1, MDT.DeleteMakeModel("Contoso", "X2"))
        ' Reading a deleted row gives an empty object with ID 0, not Nothing.
        Assert.Equal(0, MDT.GetMakeModel(id).ID)
    End Sub

    <Fact>
    Sub Roles_OfObjectsAndMappings()
        Dim roleID = MDT.AddRole("Kiosk")
        Dim otherID = MDT.AddRole("Office")
        Assert.Equal(roleID, MDT.GetRoleID("Kiosk"))
        Dim computerID = MDT.AddComputer("", "", "00:11:22:33:44:02", "", "")

        ' The role can be given by name or by ID, and the object type as "Computer" or "C". Roles
        ' are sorted because their order is not fixed.
        MDT.AddRoleToObject(computerID, "Computer", "Kiosk")
        MDT.AddRoleToObject(computerID, "C", otherID)
        Assert.Equal({"Kiosk", "Office"}, MDT.GetComputerRoles("", "", "00:11:22:33:44:02", "").OrderBy(Function(r) r))
        Assert.Equal(1, MDT.DeleteRoleFromObject(computerID, "C", otherID))
        ' Renaming a role shows up at once in the computer's roles.
        Assert.Equal("1", MDT.UpdateRole(roleID, "Kiosk2"))
        Assert.Equal({"Kiosk2"}, MDT.GetComputerRoles("", "", "00:11:22:33:44:02", ""))

        MDT.AddRoleMapping(roleID, "Kiosk App")
        MDT.AddRoleMapping(otherID, "Office App")
        ' GetRoleMappings with a role ID gives that role's mappings with its current name. Without
        ' an argument it lists all mappings.
        Dim mapping = MDT.GetRoleMappings(roleID).Single
        Assert.Equal({"Kiosk2", "Kiosk App"}, {mapping.Role, mapping.ARPName})
        Assert.Equal(2, MDT.GetRoleMappings.Where(Function(m) m.ID = roleID OrElse m.ID = otherID).Count)
        ' Deleting a role by name also removes its mappings.
        Assert.Equal("1", MDT.DeleteRole("Office"))
        Assert.Equal(0, MDT.GetRole(otherID).ID)
        Assert.Empty(MDT.GetRoleMappings(otherID))
    End Sub

    <Fact>
    Sub Packages_OfObjectsAndMappings()
        Dim packageID = MDT.AddPackage("LAB00001:Install")
        Dim locationID = MDT.AddLocation("Packaged")
        ' Packages can be linked by ID or by name, with the object type as "Location" or "L".
        MDT.AddPackageToObject(locationID, "Location", packageID)
        MDT.AddPackageToObject(locationID, "L", "LAB00002:Install")
        MDT.AddPackageMapping("LAB00003:Install", "Some App")
        ' After SynchronizePackages, names used only in object links and mappings have package
        ' IDs.
        Assert.True(MDT.SynchronizePackages())
        Assert.True(MDT.GetPackageID("LAB00002:Install") > 0)
        Assert.True(MDT.GetPackageID("LAB00003:Install") > 0)

        Assert.Equal("1", MDT.UpdatePackage(packageID, "LAB00001:Setup"))
        Assert.Equal("LAB00001:Setup", MDT.GetPackage(packageID).Name)
        ' The link is removed under the package's new name, after the rename.
        Assert.Equal("1", MDT.DeletePackageFromObject(locationID, "L", "LAB00001:Setup"))
        Assert.Equal("1", MDT.DeletePackageMapping("LAB00003:Install", "Some App"))
        Assert.Equal("1", MDT.DeletePackage(packageID))
        Assert.DoesNotContain(MDT.GetPackages, Function(p) p.ID = packageID)
    End Sub

    <Fact>
    Sub Settings_AndCustomSettings()
        Dim id = MDT.AddMakeModel("Settings", "M1")
        ' Default settings give OSInstall "YES", and the object type can be "MakeModel" or "M". A
        ' custom setting never set reads as "".
        Assert.Equal("1", MDT.AddDefaultSettings(id, "M"))
        Assert.Equal("YES", MDT.GetSetting(id, "MakeModel", "OSInstall"))
        Assert.Equal("1", MDT.SetSetting(id, "M", "OSInstall", "NO"))
        Assert.Equal("NO", MDT.GetSetting(id, "M", "OSInstall"))

        Assert.Equal("", MDT.GetCustomSetting(id, "M", "Building"))
        Assert.Equal("1", MDT.SetCustomSetting(id, "M", "Building", "B7"))
        Assert.Equal("B7", MDT.GetCustomSetting(id, "M", "Building"))
        Assert.Equal("1", MDT.DeleteSettingsFromObject(id, "M"))
    End Sub

    <Fact>
    Sub ApplicationsAndAdministrators_OfObject()
        Dim id = MDT.AddRole("Apps")
        ' Adding returns a Boolean, while the delete calls return the string "1".
        Assert.True(MDT.AddApplicationToObject(id, "R", "{app-1}"))
        Assert.True(MDT.AddApplicationToObject(id, "R", "{app-2}"))
        Assert.Equal("1", MDT.DeleteApplicationFromObject(id, "R", "{app-1}"))
        Assert.Equal("1", MDT.DeleteAllApplicationsFromObject(id, "R"))

        Assert.True(MDT.AddAdministratorToObject(id, "R", "LAB\admin1"))
        ' GetAdministrators lists administrators across all objects.
        Assert.Contains("LAB\admin1", MDT.GetAdministrators)
        Assert.Equal("1", MDT.DeleteAdministratorFromObject(id, "R", "LAB\admin1"))
        Assert.DoesNotContain("LAB\admin1", MDT.GetAdministrators)
    End Sub

    <Fact>
    Sub SCCMTaskSequences_AddUpdateListDelete()
        Dim id = MDT.AddSCCMTaskSequence("LAB00010", "Deploy", "Windows", "LAB00020", "LAB20000", True)
        ' The record is read, changed and written back whole by UpdateSCCMTaskSequence.
        Dim ts = MDT.GetSCCMTaskSequence(id)
        ts.Enabled = False
        ts.Name = "Deploy old"
        Assert.Equal(1, MDT.UpdateSCCMTaskSequence(ts))

        Assert.Equal("Deploy old", MDT.GetSCCMTaskSequence(id).Name)
        ' Once disabled, the record is left out of GetSCCMTaskSequences(True) but still listed by
        ' GetSCCMTaskSequences(False).
        Assert.DoesNotContain(MDT.GetSCCMTaskSequences(True), Function(t) t.SCCMTaskSequenceID = id)
        Assert.False(MDT.GetSCCMTaskSequences(False).Single(Function(t) t.SCCMTaskSequenceID = id).Enabled)
        Assert.Equal(1, MDT.DeleteSCCMTaskSequence(id))
    End Sub

    <Fact>
    Sub BlankIdentifiers_ReturnZeroAndAddNothing()
        Dim before = MDT.GetComputers.Count
        ' With no serial number, asset tag, MAC or UUID, add, lookup and update all give 0, and no
        ' row is inserted.
        Assert.Equal(0, MDT.AddComputer("", "", Nothing, "", "description only"))
        Assert.Equal(0, MDT.GetComputerID("", "", "", ""))
        Assert.Equal(0, MDT.UpdateComputer(New ComputerIdentity))
        Assert.Equal(before, MDT.GetComputers.Count)
    End Sub

    <Fact>
    Sub MissingRow_GivesEmptyObject()
        ' A missing ID gives an object with default fields: ID 0 and Nothing strings.
        Dim computer = MDT.GetComputer(999999)
        Assert.Equal(0, computer.ID)
        Assert.Null(computer.SerialNumber)
        Assert.Null(MDT.GetLocation(999999).Location)
        Assert.Null(MDT.GetSCCMTaskSequence(999999).Name)
    End Sub

    <Fact>
    Sub GetSCCMTaskSequences_LetsDatabaseErrorThrough()
        ' Pointing at a database that does not exist makes GetSCCMTaskSequences throw
        ' SqlException, while GetComputerID returns 0.
        Dim broken As New Controller(ConnectionString.Replace("Initial Catalog=", "Initial Catalog=Missing"))
        Assert.ThrowsAny(Of SqlException)(Function() broken.GetSCCMTaskSequences())
        Assert.Equal(0, broken.GetComputerID("SN", "", "", ""))
    End Sub

End Class
