Imports SelraVik.Deployment.AD

' The older controller: the sites with their subnets, the domains, the site of an address (first
' argument), then a computer (second argument) found and moved to an OU (third argument) through the
' domain controller of the address's site.
' Arguments: address, computer name, OU DN, domain DN, user DN, password (the stand-in directory's by default).
Module Program
    Function Main(args As String()) As Integer
        Dim arg = Function(i As Integer, value As String) If(args.Length > i, args(i), value)
        Dim domain = arg(3, "DC=selravik,DC=test")
        Dim ad As New Controller_Old(domain, arg(4, "CN=Administrator,CN=Users," & domain), arg(5, "Passw0rd!"))

        For Each site In ad.GetSites()
            Console.WriteLine("site {0} ({1}): subnets {2}; servers {3}", site.Name, site.Location, String.Join(", ", site.Subnets), String.Join(", ", site.DomainControllers))
        Next
        For Each d In ad.GetDomains()
            Console.WriteLine("domain {0}", d.Name)
        Next
        Console.WriteLine("site of {0}: {1}", arg(0, "10.1.2.7"), ad.GetSite(arg(0, "10.1.2.7")))

        Dim computer = ad.FindComputer(arg(1, "PC001"))
        Console.WriteLine("computer: {0}", If(computer Is Nothing, "not found", computer.Path))
        If computer Is Nothing Then Return 1
        Console.WriteLine("moved: {0}", ad.MoveComputerToOU(arg(1, "PC001"), arg(2, "OU=Hamburg,OU=Workstations," & domain), arg(0, "10.1.2.7")))
        Console.WriteLine("computer: {0}", ad.FindComputer(arg(1, "PC001")).Path)
        Return 0
    End Function
End Module
