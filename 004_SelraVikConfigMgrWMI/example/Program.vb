Imports SelraVik.ConfigMgr
Imports SelraVik.ConfigMgr.WMI

''' <summary>
''' Connects to the site provider named on the command line (default sccm01), lists the collections,
''' creates a collection with a direct rule, lists its members and creates a package with a program.
''' </summary>
Module Program
    ''' <summary>
    ''' Connects to the provider, then creates and lists a collection, its members, a package and a
    ''' program, in that order.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim server = If(args.Length > 0, args(0), "sccm01")
        Dim conn As New ConnectionManager
        ' Connect must come first. It fills ServerName, SiteCode, SiteName and Version, and every
        ' repository below is built on this connection.
        conn.Connect(server)
        Console.WriteLine("Connected to {0}, site {1} ({2}), provider {3}", conn.ServerName, conn.SiteCode, conn.SiteName, conn.Version)

        Dim collections = New SMS_CollectionRepository(conn)
        For Each c In collections.GetAll()
            Console.WriteLine("Collection {0}  {1}", c.CollectionID, c.Name)
        Next

        ' The HHmmss suffix keeps collection names apart between runs on the same day.
        Dim created = collections.Create("Example " & DateTime.Now.ToString("HHmmss"), "Made by the example")
        ' The provider assigns the ID; the tests show it starts with the site code.
        Dim id = created.SMS_Collection.CollectionID
        Console.WriteLine("Created collection {0} ({1})", id, created.SMS_Collection.Name)
        ' First throws if no system named WS-0001 exists.
        Dim computer = New SMS_R_SystemRepository(conn).Find("WS-0001").First()
        ' A direct rule ties the collection to one resource by its ResourceID. The rule name here
        ' is just the computer's name.
        Dim rule = collections.AddMembershipRule(id, New SMS_CollectionRuleDirect With {.ResourceClassName = "SMS_R_System", .ResourceID = computer.ResourceID, .RuleName = computer.Name})
        ' The tests treat a ReturnValue of 0 as success.
        Console.WriteLine("AddMembershipRule returned {0}", rule.ReturnValue)
        For Each m In New SMS_FullCollectionMembershipRepository(conn).GetByCollection(id)
            Console.WriteLine("Member of {0}: {1} ({2})", id, m.Name, m.ResourceID)
        Next

        Dim packages = New SMS_PackageRepository(conn)
        Dim pkg = packages.Create(New SMS_Package With {.Name = "Example tools", .Manufacturer = "Selravik", .Version = "1.0", .PkgSourcePath = "\\sccm01\Sources$\Tools", .PkgSourceFlag = SMS_PackageBaseClass.enuPkgSourceFlag.STORAGE_DIRECT})
        Console.WriteLine("Created package {0} ({1}), return value {2}", pkg.SMS_Package.PackageID, pkg.SMS_Package.Name, pkg.ReturnValue)
        Dim programs = New SMS_ProgramRepository(conn)
        ' Programs are written as raw instances: properties are set by name and saved with Put,
        ' unlike the typed Create used for packages.
        Dim program = programs.CreateInstance()
        program("PackageID") = pkg.SMS_Package.PackageID
        program("ProgramName") = "Install"
        program("CommandLine") = "install.cmd"
        program.Put()
        ' Find takes the text of a WQL condition, so the package ID is quoted inside it.
        For Each p In programs.Find(String.Format("PackageID = '{0}'", pkg.SMS_Package.PackageID))
            Console.WriteLine("Program {0} of {1}: {2}", p.ProgramName, p.PackageID, p.CommandLine)
        Next
        Return 0
    End Function
End Module
