Imports System.Runtime.InteropServices
Imports SelraVik.Deployment.AD
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The older controller against the stand-in directory (stubs/slapd.sh start, seed stubs/slapd/seed.ldif).
''' </summary>
Public Class ControllerOldTests

    Private Const Domain As String = "DC=selravik,DC=test"
    Private Const Workstations As String = "OU=Workstations," & Domain
    Private Const Jane As String = "CN=Jane Doe,CN=Users," & Domain
    Private Const Pc001 As String = "CN=PC001,OU=Berlin," & Workstations

    ''' <summary>
    ''' Uses the seed's administrator credentials. xUnit builds a new class instance for each Fact,
    ''' so every test gets its own controller.
    ''' </summary>
    Private ReadOnly ad As New Controller_Old(Domain, "CN=Administrator,CN=Users," & Domain, "Passw0rd!")

    <Fact>
    Public Sub FindsObjectsAndTheirNames()
        Assert.Equal("LDAP://" & Pc001, ad.FindComputer("PC001").Path)
        Assert.Equal("LDAP://" & Jane, ad.FindUser("jdoe").Path)
        Assert.Null(ad.FindUser("nobody"))
        Assert.Null(ad.FindUser(""))
        Assert.Null(New Controller_Old().FindComputer("PC001"))

        ' With returnType distinguishedName the result is a full ADsPath. With ObjectGUID it is a
        ' GUID string that ConvertDNtoGUID reproduces and ConvertGuidToDn turns back into the bare
        ' DN.
        Assert.Equal("LDAP://" & Jane, ad.GetObjectDistinguishedName(Controller_Old.objectClass.user, Controller_Old.returnType.distinguishedName, "jdoe", Domain))
        Assert.Equal("LDAP://CN=Workstation Admins,CN=Users," & Domain, ad.GetObjectDistinguishedName(Controller_Old.objectClass.group, Controller_Old.returnType.distinguishedName, "Workstation Admins", Domain))
        Dim guid As String = ad.GetObjectDistinguishedName(Controller_Old.objectClass.computer, Controller_Old.returnType.ObjectGUID, "PC001", Domain)
        Assert.Equal(guid, ad.ConvertDNtoGUID(Pc001))
        Assert.Equal(Pc001, Controller_Old.ConvertGuidToDn(guid))
        ' An unknown DN gives "" from ConvertDNtoGUID. An unknown name passed to
        ' GetObjectDistinguishedName throws NullReferenceException instead.
        Assert.Equal("", ad.ConvertDNtoGUID("CN=Nobody," & Domain))
        Assert.Throws(Of NullReferenceException)(Function() ad.GetObjectDistinguishedName(Controller_Old.objectClass.computer, Controller_Old.returnType.distinguishedName, "NOPC", Domain))
        ' The first three GUID groups are written byte-reversed: 00112233 becomes \33\22\11\00,
        ' 4455 becomes \55\44 and 6677 becomes \77\66. The last eight bytes keep their order.
        Assert.Equal("\33\22\11\00\55\44\77\66\88\99\aa\bb\cc\dd\ee\ff", Controller_Old.ConvertGuidToOctetString("00112233-4455-6677-8899-aabbccddeeff"))
    End Sub

    <Fact>
    Public Sub ReadsAttributes()
        Assert.Equal("Deployment engineer", ad.AttributeValuesSingleString("description", "LDAP://" & Jane))
        Assert.Equal("", ad.AttributeValuesSingleString("mail", "LDAP://" & Jane))
        ' Only attributes that hold a value on the object are listed, so mail is absent. Exists
        ' takes a bare DN, not an ADsPath.
        Dim names As ArrayList = Controller_Old.GetUsedAttributes(Jane)
        Assert.Contains("sAMAccountName", names.Cast(Of String))
        Assert.Contains("memberOf", names.Cast(Of String))
        Assert.DoesNotContain("mail", names.Cast(Of String))
        Assert.True(Controller_Old.Exists(Jane))
        Assert.False(Controller_Old.Exists("CN=Nobody," & Domain))
        Assert.ThrowsAny(Of COMException)(Function() ad.AttributeValuesSingleString("description", Jane))
    End Sub

    <Fact>
    Public Sub MovesAComputerThroughTheDomainControllerOfItsSite()
        Dim hamburg As String = "OU=Hamburg," & Workstations
        Assert.True(ad.MoveComputerToOU("PC001", hamburg, "10.1.2.7"))
        Assert.True(Controller_Old.Exists("CN=PC001," & hamburg))
        Assert.True(ad.MoveComputerToOU("PC001", "LDAP://OU=Berlin," & Workstations, ""))
        Assert.True(Controller_Old.Exists(Pc001))
        Assert.False(ad.MoveComputerToOU("NOPC", hamburg, ""))
        Assert.False(ad.MoveComputerToOU("PC001", "OU=Nowhere," & Domain, "127.0.0.1"))
        Assert.False(ad.MoveComputerToOU("PC001", hamburg, "10"))
    End Sub

    <Fact>
    Public Sub SitesSubnetsAndSiteOfAnAddress()
        Dim branch As Site = ad.GetSites().Single(Function(s) s.Name = "Branch")
        Assert.Equal("Hamburg", branch.Location)
        ' Subnets are sorted before comparing because the order they are read in is not fixed.
        Assert.Equal(New String() {"10.1.2.0/24", "192.168.10.0/24"}, branch.Subnets.OrderBy(Function(s) s))
        Assert.Equal(New String() {"dc2.branch.selravik.test"}, branch.DomainControllers)
        Assert.Equal(New String() {"branch.selravik.test"}, branch.Domains)

        Assert.Equal("Branch", ad.GetSite("10.1.2.7"))
        Assert.Equal("Default-First-Site-Name", ad.GetSite("10.1.200.1"))
        Assert.Equal("", ad.GetSite("10.9.9.9"))
        ' Each overlap is reported as one string in the form "Site:subnet - Site:subnet".
        Assert.Equal(New String() {"Default-First-Site-Name:10.1.0.0/16 - Branch:10.1.2.0/24"}, ad.GetOverlappingADSubnets())

        Assert.True(Controller_Old.IPInSubnet("10.1.2.255", "10.1.2.0/24"))
        Assert.False(Controller_Old.IPInSubnet("10.1.3.0", "10.1.2.0/24"))
        Assert.False(Controller_Old.IPInSubnet("10.1.2.1", "10.1.2.0"))
        ' 1*16777216 + 2*65536 + 3*256 + 4 = 16909060.
        Assert.Equal(16909060L, Controller_Old.IPToDecimal("1.2.3.4"))
        ' A /32 inside a /24 overlaps it. Two adjacent /24s do not.
        Assert.True(Controller_Old.SubnetOverlapsSubnet("10.1.0.0/24", "10.1.0.255/32"))
        Assert.False(Controller_Old.SubnetOverlapsSubnet("10.1.0.0/24", "10.1.1.0/24"))
    End Sub

    <Fact>
    Public Sub DomainsAndForest()
        Dim domains As List(Of Domain) = ad.GetDomains()
        ' Domains are matched by DNS name. The child's Parent holds the root's name, and the
        ' root's Children lists the child.
        Dim root As Domain = domains.Single(Function(d) d.Name = "selravik.test")
        Assert.Null(root.Parent)
        Assert.Equal(New String() {"branch.selravik.test"}, root.Children)
        Assert.Equal("Windows2012R2Domain", root.DomainMode)
        Assert.Equal("dc1.selravik.test", root.PdcRoleOwner)
        Assert.Equal("selravik.test", domains.Single(Function(d) d.Name = "branch.selravik.test").Parent)

        Dim forest As Forest = ad.GetForest()
        Assert.Equal("selravik.test", forest.RootDomain)
        Assert.Equal("dc1.selravik.test", forest.NamingRoleOwner)
        Assert.Equal(2, forest.Domains.Count)
    End Sub

    <Fact>
    Public Sub SccmSitesPublishedInTheDirectory()
        Assert.Equal("LAB", ad.GetSCCMSite("10.2.0.5"))
        Assert.Equal("CEN", ad.GetSCCMAssignedSite("10.2.0.5"))
        Assert.Equal("BR1", ad.GetSCCMSite("192.168.10.5"))
        Assert.Equal("LAB", ad.GetSCCMAssignedSite("192.168.10.5"))
        ' A boundary range without an assignment site code leaves the lookup to the site's boundaries.
        Assert.Equal("LAB", ad.GetSCCMAssignedSite("10.1.2.7"))
        ' An address outside every boundary gives "". Text that is not an address throws
        ' FormatException rather than returning "".
        Assert.Equal("LAB", ad.GetSCCMSite("10.1.9.9"))
        Assert.Equal("", ad.GetSCCMSite("10.4.5.77"))
        Assert.Throws(Of FormatException)(Function() ad.GetSCCMSite("not-an-ip"))
        Assert.Equal("sccm01.selravik.test", ad.GetSCCMSiteServer("LAB"))
        ' A site with no published server gives "".
        Assert.Equal("", ad.GetSCCMSiteServer("BR1"))
        Assert.Equal(New String() {"sccm01.selravik.test"}, ad.GetSCCMServerLocatorPoints())
    End Sub

End Class
