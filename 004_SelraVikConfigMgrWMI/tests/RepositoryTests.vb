Imports System.Runtime.InteropServices
Imports SelraVik.ConfigMgr
Imports SelraVik.ConfigMgr.WMI
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The SCCM jobs through ConnectionManager and the repositories, against the System.Management
''' stand-in serving the seeded site PS1 (sccm01) and its child PS2 (sccm02).
''' </summary>
Public Class RepositoryTests

    ''' <summary>
    ''' Each test opens its own connection to sccm01 and fails at once if Connect returns False.
    ''' </summary>
    Private Shared Function Connect() As ConnectionManager
        Dim conn As New ConnectionManager
        Assert.True(conn.Connect("sccm01"))
        Return conn
    End Function

    <Fact>
    Public Sub Connect_FindsProviderSiteAndVersion()
        Dim conn = Connect()
        ' Connect expands the short name sccm01 to its full host name and reads the site code,
        ' site name and provider version from the provider.
        Assert.Equal("PS1", conn.SiteCode)
        Assert.Equal("sccm01.selravik.local", conn.ServerName)
        Assert.Equal("Selravik Central", conn.SiteName)
        Assert.Equal("4.00.6487.2000", conn.Version)

        Dim child As New ConnectionManager
        ' A child site is reached with a UNC-style server name and an explicit site code.
        Assert.True(child.Connect("\\sccm02.selravik.local", "PS2"))
        Assert.Equal("PS2", child.SiteCode)
        Assert.Equal("Selravik Branch", child.SiteName)
    End Sub

    <Fact>
    Public Sub Connect_RejectsMissingServerBadSiteCodeAndServersWithoutProvider()
        ' An empty server gives ArgumentNullException and a two-letter code gives
        ' ArgumentException. sccm02 without a code is refused, though it connects with PS2 given.
        ' An unknown host gives COMException, and a wrong code on a valid server gives
        ' ManagementException while leaving Connected False.
        Assert.Throws(Of ArgumentNullException)(Function() New ConnectionManager().Connect(""))
        Assert.Throws(Of ArgumentException)(Function() New ConnectionManager().Connect("sccm01", "PS"))
        Assert.Throws(Of ArgumentException)(Function() New ConnectionManager().Connect("sccm02"))
        Assert.Throws(Of COMException)(Function() New ConnectionManager().Connect("nosuchserver"))
        Dim conn As New ConnectionManager
        Assert.Throws(Of Management.ManagementException)(Function() conn.Connect("sccm01", "XX9"))
        Assert.False(conn.Connected)
    End Sub

    <Fact>
    Public Sub Collections_CreateWithDirectRuleListsMembersAndDeletes()
        Dim conn = Connect()
        Dim repo As New SMS_CollectionRepository(conn)
        ' A new collection reports ReturnValue 0 and gets an ID prefixed with the site code.
        ' GetByParentCollection with no argument includes it.
        Dim created = repo.Create("Finance", "Finance PCs")
        Assert.Equal(0, created.ReturnValue)
        Dim id = created.SMS_Collection.CollectionID
        Assert.StartsWith("PS1", id)
        Assert.Contains(repo.GetByParentCollection(), Function(c) c.CollectionID = id)

        ' In the seed, ResourceID 16777222 is SRV-FILE01.
        Dim rule As New SMS_CollectionRuleDirect With {.ResourceClassName = "SMS_R_System", .ResourceID = 16777222, .RuleName = "SRV-FILE01"}
        Assert.Equal(0, repo.AddMembershipRule(id, rule).ReturnValue)
        Dim members = New SMS_FullCollectionMembershipRepository(conn).GetByCollection(id)
        Assert.Equal({"SRV-FILE01"}, members.Select(Function(m) m.Name).ToArray())
        ' The member count follows the direct rule: 1 after adding it and 0 after deleting it.
        Assert.Equal(1, repo.GetNumResults(id).Result)
        Assert.Contains(repo.GetByResource(16777222), Function(c) c.CollectionID = id)

        Assert.Equal(0, repo.DeleteMembershipRule(id, rule).ReturnValue)
        Assert.Equal(0, repo.GetNumResults(id).Result)
        ' A rule for a resource that does not exist returns -1 instead of throwing, and its
        ' extended status description names the missing ID.
        Dim missing = repo.AddMembershipRule(id, New SMS_CollectionRuleDirect With {.ResourceClassName = "SMS_R_System", .ResourceID = 42})
        Assert.Equal(-1, missing.ReturnValue)
        Assert.Contains("42", missing.SMS_ExtendedStatus.Description)

        Assert.Equal(0, repo.Delete(id).ReturnValue)
        Assert.DoesNotContain(repo.GetAll(), Function(c) c.CollectionID = id)
        ' Deleting an already deleted collection returns -1.
        Assert.Equal(-1, repo.Delete(id).ReturnValue)
    End Sub

    <Fact>
    Public Sub Collections_QueryRuleFollowsImportedMachinesOnRefresh()
        Dim conn = Connect()
        Dim repo As New SMS_CollectionRepository(conn)
        Dim id = repo.Create("Workstations by name", "").SMS_Collection.CollectionID
        ' The first query rule gets QueryID 1 and matches the two seeded WS- machines.
        Dim added = repo.AddMembershipRule(id, New SMS_CollectionRuleQuery With {.RuleName = "WS", .QueryExpression = "select * from SMS_R_System where Name like 'WS-%'"})
        Assert.Equal(1, added.QueryID)
        Assert.Equal(2, repo.GetNumResults(id).Result)

        ' The imported WS-0100 is counted only after RequestRefresh, going from 2 to 3.
        ' DeleteAllMembers returns 0 but leaves the count at 3 while the query rule stays.
        Dim import = New SMS_SiteRepository(conn).ImportMachineEntry("WS-0100", "00:15:5D:01:09:99", "", False)
        Assert.False(import.MachineExists)
        Assert.Equal(0, repo.RequestRefresh(id, False).ReturnValue)
        Assert.Equal(3, repo.GetNumResults(id).Result)
        Assert.Equal(0, repo.DeleteAllMembers(id).ReturnValue)
        Assert.Equal(3, repo.GetNumResults(id).Result)

        ' Invalid WQL in a query rule returns -1.
        Dim bad = repo.AddMembershipRule(id, New SMS_CollectionRuleQuery With {.RuleName = "bad", .QueryExpression = "select from"})
        Assert.Equal(-1, bad.ReturnValue)
    End Sub

    <Fact>
    Public Sub Collections_SubCollectionsLoopsSettingsAndVariables()
        Dim conn = Connect()
        Dim repo As New SMS_CollectionRepository(conn)
        ' PS100011 sits under PS100010. VerifyNoLoops returns False for that pair in this order
        ' and True for PS100010 against SMS00001.
        Assert.Equal({"PS100011"}, repo.GetByParentCollection("PS100010").Select(Function(c) c.CollectionID).ToArray())
        Assert.False(repo.VerifyNoLoops("PS100011", "PS100010").Result)
        Assert.True(repo.VerifyNoLoops("PS100010", "SMS00001").Result)
        Assert.Equal(3, repo.GetTotalNumResults("PS100010").Result)

        Dim settings = New SMS_CollectionSettingsRepository(conn)
        ' GetAll leaves CollectionVariables Nothing, while Get by ID loads them. Machine settings
        ' are keyed by the resource ID as a string.
        Assert.Null(settings.GetAll().Single().CollectionVariables)
        Dim variables = settings.Get("PS100010").CollectionVariables
        Assert.Equal("OSDDomainOUName", variables.Single().Name)
        Assert.Equal("OSDComputerName", New SMS_MachineSettingsRepository(conn).Get("16777220").MachineVariables.Single().Name)
        Assert.Equal(0, repo.ClearLastNBSAdvForCollection("PS100011").ReturnValue)
        Assert.Equal(0, repo.ApproveClients({16777223}).ReturnValue)
        ' GetInstance takes a WMI object path. Approval shows up as IsApproved = 1 on the
        ' resource.
        Assert.Equal(1, conn.GetInstance("SMS_R_System.ResourceID=16777223")("IsApproved"))
    End Sub

    <Fact>
    Public Sub Packages_CreateProgramDistributeRefreshAndUnused()
        Dim conn = Connect()
        Dim packages As New SMS_PackageRepository(conn)
        Dim created = packages.Create(New SMS_Package With {.Name = "Tools", .Manufacturer = "Selravik", .PkgSourcePath = "\\sccm01\Sources$\Tools"})
        Assert.Equal(0, created.ReturnValue)
        Dim id = created.SMS_Package.PackageID
        Assert.StartsWith("PS1", id)

        Dim programs As New SMS_ProgramRepository(conn)
        Dim program = programs.CreateInstance()
        program("PackageID") = id
        program("ProgramName") = "Install"
        program("CommandLine") = "install.cmd"
        program.Put()
        Assert.Equal("install.cmd", programs.Find(String.Format("PackageID = '{0}'", id)).Single().CommandLine)

        ' The new package and PS100004 are unused. PS100003 and PS100005 are not.
        Dim unused = packages.GetUnusedPackages().Select(Function(p) p.PackageID).ToList()
        Assert.Contains(id, unused)
        Assert.Contains("PS100004", unused)
        Assert.DoesNotContain("PS100003", unused)
        Assert.DoesNotContain("PS100005", unused)

        ' Both distribution points listed by the system resource list get the package, giving two
        ' rows for it.
        Dim dps = New SMS_SystemResourceListRepository(conn).GetAll().ToArray()
        Assert.Equal(0, packages.AddDistributionPoints(id, dps).ReturnValue)
        Assert.Equal(2, New SMS_DistributionPointRepository(conn).Find(String.Format("PackageID = '{0}'", id)).Count())
        ' After the refresh and the change notification, SourceVersion reads 3.
        Assert.Equal(0, packages.RefreshPkgSource(id).ReturnValue)
        Assert.Equal(0, packages.AddChangeNotification(id).ReturnValue)
        Assert.Equal(3, packages.Get(id).SourceVersion)
        ' An unknown site code is refused with -1. A known one is stored and read back.
        Assert.Equal(-1, packages.SetSourceSite(id, "ZZZ").ReturnValue)
        Assert.Equal(0, packages.SetSourceSite(id, "PS2").ReturnValue)
        Assert.Equal("PS2", packages.Get(id).SourceSite)
    End Sub

    <Fact>
    Public Sub DistributionPoints_CreateVerifiesPackageAndDeletes()
        Dim conn = Connect()
        Dim repo As New SMS_DistributionPointRepository(conn)
        ' Single requires exactly one resource to match the WQL condition.
        Dim dp = New SMS_SystemResourceListRepository(conn).Find("ServerName = 'dp02.selravik.local'").Single()
        ' SiteName is filled from the site. An unknown package ID returns -1, and deleting the
        ' same assignment a second time returns -1.
        Dim created = repo.Create(dp, "PS100004", True)
        Assert.Equal(0, created.ReturnValue)
        Assert.Equal("Selravik Central", created.SMS_DistributionPoint.SiteName)
        Assert.Equal(-1, repo.Create(dp, "PS1FFFFF", True).ReturnValue)
        ' A distribution point row is fetched by NAL path, site code and package ID.
        Assert.Equal("PS100004", repo.Get(dp.NALPath, "PS1", "PS100004").PackageID)
        Assert.Equal(0, repo.Delete(dp, "PS100004").ReturnValue)
        Assert.Equal(-1, repo.Delete(dp, "PS100004").ReturnValue)
    End Sub

    <Fact>
    Public Sub Advertisements_ForResourceAndLazySchedule()
        Dim conn = Connect()
        Dim repo As New SMS_AdvertisementRepository(conn)
        Assert.Equal({"PS120001"}, repo.GetAdvertisements(16777220).AdvertisementIDs)
        ' GetAll leaves AssignedSchedule Nothing, while Get by ID loads it.
        Assert.Null(repo.GetAll().First(Function(a) a.AdvertisementID = "PS120001").AssignedSchedule)
        Dim advert = repo.Get("PS120001")
        ' The start time is compared in UTC so the local time zone of the test machine does not
        ' matter.
        Assert.Equal(New DateTime(2012, 3, 7, 20, 0, 0, DateTimeKind.Utc), advert.AssignedSchedule.Single().StartTime.ToUniversalTime())
        Assert.Equal("PS100010", advert.CollectionID)
    End Sub

    <Fact>
    Public Sub BootImagesAndTaskSequences()
        Dim conn = Connect()
        ' IDs are sorted because the listing order is not fixed.
        Assert.Equal({"PS100001", "PS100002"}, New SMS_BootImagePackageRepository(conn).GetAll().Select(Function(b) b.PackageID).OrderBy(Function(x) x).ToArray())
        Assert.Equal("PS100002", New SMS_TaskSequencePackageRepository(conn).Get("PS100006").BootImageID)
        ' LoadFromXml reads the schema version from the sequence element, and Steps holds one
        ' entry for this XML. Malformed XML returns -1 rather than throwing.
        Dim loaded = New SMS_TaskSequenceRepository(conn).LoadFromXml("<sequence version=""3.10""><group name=""Install""><step name=""Apply OS""><action>osdapplyos.exe</action></step></group></sequence>")
        Assert.Equal(0, loaded.ReturnValue)
        Assert.Equal("3.10", loaded.SMS_TaskSequence.SchemaVersion)
        Assert.Single(loaded.SMS_TaskSequence.Steps)
        Assert.Equal(-1, New SMS_TaskSequenceRepository(conn).LoadFromXml("<sequence").ReturnValue)
    End Sub

    <Fact>
    Public Sub SitesAndSiteControl()
        Dim conn = Connect()
        Dim sites As New SMS_SiteRepository(conn)
        ' Among all sites, only PS2 has Type 2 and a non-empty ReportingSitecode.
        Assert.Equal({"PS2"}, sites.Find("Type=2 AND ReportingSitecode<>''").Select(Function(s) s.SiteCode).ToArray())
        ' Like collections, the result depends on argument order: PS1 then SS1 gives False, and
        ' SS1 then PS1 gives True.
        Assert.False(sites.VerifyNoLoops("PS1", "SS1").Result)
        Assert.True(sites.VerifyNoLoops("SS1", "PS1").Result)
        Assert.Equal("4.00.6487.2000", sites.GetClientInfo().AvailableClientVersion)

        Dim definition = New SMS_SCI_SiteDefinitionRepository(conn).GetBySite("PS1")
        Assert.Equal("sql01.selravik.local", definition.SQLServerName)
        ' Site properties are name and value records; Value1 holds the text value.
        Assert.Equal("4.00.6487.2000", definition.Props.First(Function(p) p.PropertyName = "Full Version").Value1)
        Assert.Equal("SMS_DISTRIBUTION_MANAGER", New SMS_SCI_ConfigurationRepository(conn).GetBySite("PS1").Single().ConfigurationName)
        ' A site definition path needs all four keys: FileType, ItemName, ItemType and SiteCode.
        Assert.NotNull(conn.GetInstance("SMS_SCI_SiteDefinition.FileType=2,ItemName=""Site Definition"",ItemType=""Site Definition"",SiteCode=""PS1"""))

        Dim ident As New SMS_IdentificationRepository(conn)
        Assert.Equal("4.00.6487.2000", ident.GetProviderVersion().VersionString)
        Assert.Equal("{A1F0C3D2-6B4E-4C1A-9D2E-1F3B5C7D9E01}", ident.GetSiteID().SiteID)
    End Sub

    <Fact>
    Public Sub StatusMessagesAndSummarizers()
        Dim conn = Connect()
        Dim repo As New SMS_StatusMessageRepository(conn)
        ' Counts are taken relative to the seeded messages. Raising adds exactly one, from module
        ' "SMS Provider", and deleting it by RecordID restores the count.
        Dim before = repo.GetAll().Count()
        Assert.Equal(0, repo.RaiseInformationalStatusMsg("Deployment started", SMS_StatusMessage.enuMessageType.Milestone, AttrIDs:={400}, AttrValues:={"PS100010"}).ReturnValue)
        Dim raised = repo.Find("ModuleName = 'SMS Provider'").Single()
        Assert.Equal(before + 1, repo.GetAll().Count())
        Assert.Equal(0, repo.DeleteByID({raised.RecordID}).ReturnValue)
        Assert.Equal(before, repo.GetAll().Count())
        ' The seed holds one message of this severity, so the count ends one below the start.
        Assert.Equal(0, repo.DeleteByQuery("SELECT * FROM SMS_StatusMessage WHERE Severity = 3221225472").ReturnValue)
        Assert.Equal(before - 1, repo.GetAll().Count())

        Dim summarizers As New SMS_ComponentSummarizerRepository(conn)
        ' The seed has errors on at least one summarizer, and DeleteStatistics resets Errors to 0
        ' on all of them.
        Assert.Contains(summarizers.GetAll(), Function(s) s.Errors > 0)
        Assert.Equal(0, summarizers.DeleteStatistics().ReturnValue)
        Assert.All(summarizers.GetAll(), Sub(s) Assert.Equal(0, s.Errors))
    End Sub

    <Fact>
    Public Sub StateMigration_AssociationsAndKeys()
        Dim conn = Connect()
        Dim repo As New SMS_StateMigrationRepository(conn)
        ' The seeded pair returns a fixed key. A new association gets a 32-character key.
        Assert.Equal("6F1C0A9E3B7D4E21A58C9F0B2D4E6A81", repo.GetEncryptDecryptKey(16777220, 16777221).Key)
        Assert.Equal(0, repo.AddAssociation(16777222, 16777223, {"SELRAVIK\bob"}).ReturnValue)
        Assert.Equal(32, repo.GetEncryptDecryptKey(16777222, 16777223).Key.Length)
        Assert.Equal(0, repo.DeleteAssociation(16777222, 16777223).ReturnValue)
        ' Deleting an association a second time returns -1 and fills the extended status.
        Dim again = repo.DeleteAssociation(16777222, 16777223)
        Assert.Equal(-1, again.ReturnValue)
        Assert.NotNull(again.SMS_ExtendedStatus)
    End Sub

    <Fact>
    Public Sub Certificates_BlockRegisterAndUse()
        Dim conn = Connect()
        Dim pxe As New SMS_PXECertificateInfoRepository(conn)
        ' Blocking is stored and read back. An unknown certificate name returns -1.
        Assert.Equal(0, pxe.BlockCertificate("PXE-SCCM01").ReturnValue)
        Assert.True(pxe.Get("PXE-SCCM01").IsBlocked)
        Assert.Equal(-1, pxe.BlockCertificate("PXE-NONE").ReturnValue)

        Dim sites As New SMS_SiteRepository(conn)
        ' IsUsedCert turns True only after SubmitRegistrationRecord has registered the certificate
        ' under that ID. The ID can then be blocked through SMS_CertificateInfo.
        Assert.False(sites.IsUsedCert("30820ABC").ReturnValue)
        Assert.Equal(0, sites.SubmitRegistrationRecord("GUID:MEDIA-0001", "30820ABC", ServerName:="sccm01").ReturnValue)
        Assert.True(sites.IsUsedCert("30820ABC").ReturnValue)
        Assert.Equal(0, New SMS_CertificateInfoRepository(conn).BlockCertificate("GUID:MEDIA-0001").ReturnValue)
    End Sub

    <Fact>
    Public Sub SystemResources_ImportFindAndClasses()
        Dim conn = Connect()
        Dim sites As New SMS_SiteRepository(conn)
        Dim first = sites.ImportMachineEntry("NEW-0001", "00:15:5D:0A:0B:0C", "8A6B1C2D-0000-4000-8000-00000000AB01", False)
        Assert.False(first.MachineExists)
        ' Importing the same MAC again reports MachineExists and returns the first ResourceID
        ' instead of adding a duplicate.
        Dim second = sites.ImportMachineEntry("NEW-0001", "00:15:5D:0A:0B:0C", "", False)
        Assert.True(second.MachineExists)
        Assert.Equal(first.ResourceID, second.ResourceID)
        Dim systems As New SMS_R_SystemRepository(conn)
        ' A system can be found by MAC or by SMBIOS GUID. Giving neither throws
        ' ArgumentNullException.
        Assert.Equal("NEW-0001", systems.Find("00:15:5D:0A:0B:0C", Nothing).Single().Name)
        Assert.Equal("NEW-0001", systems.Find(Nothing, "8A6B1C2D-0000-4000-8000-00000000AB01").Single().Name)
        Assert.Throws(Of ArgumentNullException)(Function() systems.Find(Nothing, ""))
        ' Class names are sorted because the order is not fixed.
        Assert.Equal({"SMS_G_System_COMPUTER_SYSTEM", "SMS_R_System"}, New SMS_ResourceMapRepository(conn).GetClassesWithData(16777220).ClassNames.OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub Schedules_WriteAndReadTokens()
        Dim conn = Connect()
        Dim repo As New SMS_ScheduleMethodsRepository(conn)
        Dim start As New DateTime(2013, 5, 6, 22, 30, 0)
        ' A weekly schedule is written as a 16-character token. Reading it back returns the same
        ' StartTime and HourDuration.
        Dim written = repo.WriteToString({New SMS_ST_RecurWeekly With {.StartTime = start, .Day = DayOfWeek.Monday, .ForNumberOfWeeks = 2, .HourDuration = 3}})
        Assert.Equal(0, written.ReturnValue)
        Assert.Equal(16, written.StringData.Length)
        Dim token = repo.ReadFromString(written.StringData).TokenData.Single()
        Assert.Equal(start, token.StartTime)
        Assert.Equal(3, token.HourDuration)
        ' Unlike most calls here, an invalid token throws ManagementException instead of returning
        ' -1.
        Assert.Throws(Of Management.ManagementException)(Function() repo.ReadFromString("XYZ"))
    End Sub

    <Fact>
    Public Sub Queries_FindAndValidate()
        Dim conn = Connect()
        Assert.Equal(2, New SMS_QueryRepository(conn).Find("TargetClassName = 'SMS_R_System'").Count())
        Dim rules As New SMS_CollectionRuleQueryRepository(conn)
        ' ValidateQuery reports its result as a Boolean ReturnValue.
        Assert.True(rules.ValidateQuery("select * from SMS_R_System where Name like 'WS-%'").ReturnValue)
        Assert.False(rules.ValidateQuery("select * from where").ReturnValue)
    End Sub
End Class
