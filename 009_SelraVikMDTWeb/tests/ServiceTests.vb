Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Web
Imports Xunit

''' <summary>
''' The web program's services over the repositories of a real MDT database: the identity lists
''' with their search, and the ordered element lists of an identity.
''' </summary>
Public Class ServiceTests
    Implements IClassFixture(Of MDTDatabase)

    ''' <summary>
    ''' xUnit makes one MDTDatabase for this class and shares it between both tests, so each test
    ''' uses its own descriptions, types and IDs to keep its rows apart.
    ''' </summary>
    Private ReadOnly db As MDTDatabase

    Sub New(db As MDTDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub Identities_AddAndSearch()
        ' Every service here gets a repository built on the fixture's entity connection string.
        Dim computers As New ComputerService(New ComputerRepository(db.EntityConnectionString))
        Dim added = computers.AddComputer(New ComputerDetailsModel With {.Description = "PC-Search-1", .MacAddress = "00:11:22:33:44:55"})
        computers.AddComputer(New ComputerDetailsModel With {.Description = "Other", .SerialNumber = "SN-Search-2"})
        Assert.True(added.ID > 0)
        Assert.Equal({"00:11:22:33:44:55"}, computers.GetComputers("PC-Search").ToList.Select(Function(c) c.MacAddress))
        ' The search matches on the serial number as well as the description, since "SN-Search"
        ' appears only in the second computer's serial number.
        Assert.Equal({"SN-Search-2"}, computers.GetComputers("SN-Search").ToList.Select(Function(c) c.SerialNumber))
        ' The computer's Name comes back as the Description it was added with.
        Assert.Equal("PC-Search-1", computers.GetComputer(added.ID).Name)

        Dim locations As New LocationService(New LocationRepository(db.EntityConnectionString))
        locations.AddLocation(New LocationDetailsModel With {.Location = "Head office"})
        locations.AddLocation(New LocationDetailsModel With {.Location = "Branch"})
        Assert.Equal({"Head office"}, locations.GetLocations("office").ToList.Select(Function(l) l.Name))
        ' A total of 2 holds only while no other test in this class adds locations to the shared
        ' database.
        Assert.Equal(2, locations.GetLocations().Count())

        Dim makeModels As New MakeModelService(New MakeModelRepository(db.EntityConnectionString))
        makeModels.AddMakeModel(New MakeModelDetailsModel With {.Make = "Contoso", .Model = "M1"})
        ' The make and model are joined with a space to form the Name.
        Assert.Equal({"Contoso M1"}, makeModels.GetMakeModels("M1").ToList.Select(Function(m) m.Name))
    End Sub

    <Fact>
    Public Sub ElementLists_InSequenceAndReordered()
        Dim applications As New Settings_ApplicationService(New Settings_ApplicationRepository(db.EntityConnectionString))
        applications.Add("Computer", 7, "{app-1}")
        applications.Add("Computer", 7, "{app-2}")
        ' Same ID but type "Location", so it must stay out of the Computer list checked next.
        applications.Add("Location", 7, "{app-3}")
        Assert.Equal({"{app-1}", "{app-2}"}, applications.GetList("Computer", 7).Select(Function(a) a.Value))

        Dim reordered = applications.GetList("Computer", 7).ToList
        reordered.Reverse()
        ' The type is passed as "C" here; the stored rows must still read back as type "Computer".
        applications.EditSequence("C", 7, reordered)
        ' A new service and repository read the list back, so the order comes from the database
        ' and not from the first service's objects.
        Dim stored = New Settings_ApplicationService(New Settings_ApplicationRepository(db.EntityConnectionString)).GetList("Computer", 7).ToList
        Assert.Equal({"{app-2}", "{app-1}"}, stored.Select(Function(a) a.Value))
        Assert.Equal({"Computer"}, stored.Select(Function(a) a.Type).Distinct)

        Dim administrators As New Settings_AdministratorService(New Settings_AdministratorRepository(db.EntityConnectionString))
        administrators.Add("Role", 3, "LAB\alice")
        administrators.Add("Role", 3, "LAB\bob")
        ' Delete takes the Sequence of the first entry, alice's, and reports success.
        Assert.True(administrators.Delete("Role", 3, administrators.GetList("Role", 3).First.Sequence))
        Assert.Equal({"LAB\bob"}, administrators.GetList("Role", 3).Select(Function(a) a.Value))
    End Sub

End Class
