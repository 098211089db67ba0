' Wraps System.DirectoryServices to query and change Active Directory: forest, domain and site
' topology, object lookup by name, GUID and distinguished name, moving a computer account into an
' OU, and resolving an IPv4 address to an AD site and to SCCM site codes and servers published
' under the System Management container. The constructor builds the root entry _Root from a domain
' and optional credentials. FindObject and GetSystemManagement, and through them every SCCM
' lookup, search beneath that root, and MoveComputerToOU may swap it for a nearer domain
' controller for all later calls. Topology methods read the current forest of the running process
' instead. IP handling turns dotted quads into numbers with IPToDecimal and compares them against
' CIDR ranges; most methods log through Trace and return an empty or partial result rather than
' throw.
Imports System.DirectoryServices

Imports System.DirectoryServices.ActiveDirectory

Public Class Controller_Old

    Public Enum returnType
        distinguishedName
        ObjectGUID
    End Enum

    ''' <summary>
    ''' Selects which objectClass filter GetObjectDistinguishedName builds; the values are used only
    ''' in that method's Select Case.
    ''' </summary>
    Public Enum objectClass
        user
        group
        computer
    End Enum

    ''' <summary>
    ''' Search base for FindObject and GetSystemManagement. It stays Nothing if the parameterless
    ''' constructor was used or the main constructor threw, and CheckRoot guards every use.
    ''' MoveComputerToOU may replace it with an entry bound to a site-local domain controller, so
    ''' later searches go to that server.
    ''' </summary>
    Private _Root As DirectoryEntry

    Private _Domain As String
    ''' <summary>
    ''' Stored credentials, reused for every DirectoryEntry created after construction. An empty
    ''' _Username means entries bind with the process's own security context.
    ''' </summary>
    Private _Username As String
    Private _Password As String
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Delegates with empty credentials, so the root entry binds as the current process identity.
    ''' </summary>
    Public Sub New(Domain As String)
        Me.New(Domain, "", "")
    End Sub

    Public Sub New(Domain As String, Username As String, Password As String)
        Me._Domain = Domain
        Me._Username = Username
        Me._Password = Password

        Try
            Trace.WriteLine("Trying to create new Active Directory Root Entry for Domain " & Me._Domain, "Constructor")

            ' Only the username is tested here. A non-empty username with an empty password still
            ' takes the credentialed overload, unlike GetObject, which needs both to be non-empty.
            If Me._Username = "" Then
                Me._Root = New DirectoryEntry(Me.AddLDAP(Me._Domain))
            Else
                Trace.WriteLine("Using credentials for supplied Username " & Me._Username, "Constructor")
                Me._Root = New DirectoryEntry(Me.AddLDAP(Me._Domain), Me._Username, Me._Password)
            End If

            Trace.WriteLine("Created new Active Directory Root Entry " & Me._Root.Path, "Constructor")

        Catch ex As Exception
            Trace.WriteLine("Unhandled exception creating Active Directory Root Entry", "Constructor")
            Trace.WriteLine(ex.Message, "Constructor")
            ' InnerException may be Nothing; Trace.WriteLine(Object, String) accepts that and
            ' writes only the category.
            Trace.WriteLine(ex.InnerException, "Constructor")
        End Try
    End Sub

    ''' <summary>
    ''' Returns all sites with Domain Controllers of the current directory
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSites() As List(Of Site)
        ' Builds one Site per ActiveDirectorySite in the current forest. Each of the four
        ' sub-collections is read inside its own empty Catch, so a failure on one (for example
        ' servers that cannot be enumerated) leaves only that list short, and the site is still
        ' added.
        Dim foundSites As New List(Of Site)

        Try
            For Each foundSite As ActiveDirectorySite In ActiveDirectory.Forest.GetCurrentForest().Sites
                Dim s As New Site()
                s.Name = foundSite.Name
                s.Location = foundSite.Location

                ' Get domain controllers 

                Try
                    For Each server As DirectoryServer In foundSite.Servers
                        s.DomainControllers.Add(server.Name)
                    Next
                Catch ex As Exception

                End Try

                Try
                    For Each server As DirectoryServer In foundSite.BridgeheadServers
                        s.BridgeheadServers.Add(server.Name)
                    Next
                Catch ex As Exception

                End Try

                Try
                    For Each subnet As ActiveDirectorySubnet In foundSite.Subnets
                        s.Subnets.Add(subnet.Name)
                    Next
                Catch ex As Exception

                End Try

                Try
                    For Each siteDomain As ActiveDirectory.Domain In foundSite.Domains
                        s.Domains.Add(siteDomain.Name)
                    Next
                Catch ex As Exception

                End Try

                foundSites.Add(s)

            Next
        Catch ex As Exception
            Trace.WriteLine("Unhandled exception.", "GetADSites")
            Trace.WriteLine(ex.Message, "GetADSites")
        End Try

        Return foundSites

    End Function

    Public Function GetDomains() As List(Of Domain)
        ' Collects one Domain per domain in the current forest, with its parent, children, domain
        ' controllers, functional mode and the names of three FSMO role holders.
        Dim myDomains As New List(Of Domain)

        Trace.WriteLine("Start searching for all Domains of current Forest", "GetDomains")

        Try
            For Each adDomain As ActiveDirectory.Domain In ActiveDirectory.Forest.GetCurrentForest().Domains
                Trace.WriteLine("Found Domain " & adDomain.Name, "GetDomains")

                Dim d As New Domain
                d.Name = adDomain.Name
                d.Forest = adDomain.Forest.Name
                ' The forest root domain has no parent, so Parent stays unset for it.
                If adDomain.Parent IsNot Nothing Then
                    d.Parent = adDomain.Parent.Name
                End If

                Try
                    If Not adDomain.Children Is Nothing Then
                        For Each child As ActiveDirectory.Domain In adDomain.Children
                            d.Children.Add(child.Name)
                            Trace.WriteLine("Found Childdomain " & child.Name, "GetDomains")
                        Next
                    End If
                Catch ex As Exception
                    Trace.WriteLine("Unhandled exception - " & ex.Message, "GetDomains")
                    Trace.WriteLine(ex.InnerException, "GetDomains")
                End Try

                Try
                    For Each dc As DomainController In adDomain.DomainControllers
                        d.DomainControllers.Add(dc.Name)
                        Trace.WriteLine("Found Domaincontroler " & dc.Name, "GetDomains")
                    Next
                Catch ex As Exception
                    Trace.WriteLine("Unhandled exception on DomainControllers of current Domain", "GetDomains")
                    Trace.WriteLine(ex.Message, "GetDomains")
                    Trace.WriteLine(ex.InnerException, "GetDomains")
                End Try


                ' These reads sit outside the inner Try blocks. If one fails, the outer Catch ends
                ' the whole loop, and the domains already added are returned without the current
                ' one.
                d.DomainMode = adDomain.DomainMode.ToString
                d.InfrastructureRoleOwner = adDomain.InfrastructureRoleOwner.Name
                d.PdcRoleOwner = adDomain.PdcRoleOwner.Name
                d.RidRoleOwner = adDomain.RidRoleOwner.Name

                myDomains.Add(d)

            Next
        Catch ex As Exception
            Trace.WriteLine("Unhandled exception in fetching Domains of CurrentForest object", "GetDomains")
            Trace.WriteLine(ex.Message, "GetDomains")
        End Try


        Return myDomains

    End Function

    ''' <summary>
    ''' Returns the current forest
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetForest() As Forest
        ' Every property is read through a fresh GetCurrentForest call. If any read throws, the
        ' Forest returned has only the fields set before the failure.
        Dim aForest As New Forest()

        Try
            aForest.Name = ActiveDirectory.Forest.GetCurrentForest.Name
            aForest.RootDomain = ActiveDirectory.Forest.GetCurrentForest.RootDomain.Name
            aForest.SchemaRoleOwner = ActiveDirectory.Forest.GetCurrentForest.SchemaRoleOwner.Name
            aForest.NamingRoleOwner = ActiveDirectory.Forest.GetCurrentForest.NamingRoleOwner.Name

            For Each adDomain As ActiveDirectory.Domain In ActiveDirectory.Forest.GetCurrentForest.Domains
                aForest.Domains.Add(adDomain.Name)
            Next

        Catch ex As Exception
            Trace.WriteLine("Unhandled exception - " & ex.ToString, "GetForest")
            Trace.WriteLine(ex.Message, "GetForest")
        End Try

        Return aForest

    End Function

    ''' <summary>
    ''' Returns the AD site of the corresponding IP Address
    ''' </summary>
    ''' <param name="IPAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSite(IPAddress As String) As String
        ' Compares the address against every subnet of every site in the current forest, with no
        ' early exit. When several subnets match, the site of the last match in enumeration order
        ' wins. An empty string means no subnet contained the address. Exceptions from the forest
        ' calls are not caught here.
        Dim siteName As String = ""

        Trace.WriteLine("Searching for Active Directory Site for IP Address " & IPAddress, "GetSite")

        For Each foundSite As ActiveDirectorySite In ActiveDirectory.Forest.GetCurrentForest().Sites
            For Each subnet As ActiveDirectorySubnet In foundSite.Subnets
                If IPInSubnet(IPAddress, subnet.Name) Then
                    siteName = foundSite.Name
                    Trace.WriteLine("Found Site " & siteName & " for IP Address " & IPAddress, "GetSite")
                End If
            Next
        Next

        If siteName = "" Then
            Trace.WriteLine("Could not find Active Directory Site for IP Address " & IPAddress, "GetSite")
        End If

        Return siteName

    End Function

    Public Function MoveComputerToOU(ComputerName As String, OUPath As String, HostIPAddress As String) As Boolean
        Dim bRc As Boolean = False

        Dim ldapServer As String = "LDAP://"
        Dim computerEntry As DirectoryEntry
        Dim OUEntry As DirectoryEntry
        Dim domainControllerEntry As DirectoryEntry


        Try
            Trace.WriteLine("Searching for a local Domain Controller for Host " & HostIPAddress, "MoveComputerToOU")

            ' Loopback and empty host addresses skip the local-DC lookup, and the move then runs
            ' against the existing root.
            If (HostIPAddress <> "") AndAlso (HostIPAddress.Substring(0, 3) <> "127") Then

                Dim siteCode As String = GetSite(HostIPAddress)
                Dim domainControllerRoot As DirectoryEntry
                domainControllerEntry = GetDCForSiteCode(siteCode)

                If Not domainControllerEntry Is Nothing Then
                    Trace.WriteLine("Connecting to local Domain Controller " & domainControllerEntry.Name, "MoveComputerToOU")
                    ldapServer = domainControllerEntry.Path.Substring(0, domainControllerEntry.Path.IndexOf("/", 7))
                    domainControllerRoot = New DirectoryEntry(ldapServer, Me._Username, Me._Password)
                    If Not domainControllerRoot Is Nothing Then
                        Trace.WriteLine("Moving Root Context to new Domain Controller", "MoveComputerToOU")
                        ' Replaces the shared root for the life of this instance, so the
                        ' FindComputer call below, and any later search, queries the site-local
                        ' domain controller.
                        Me._Root = domainControllerRoot
                    Else
                        Trace.WriteLine("Problem connection to local Domain Controller " & domainControllerEntry.Name, "MoveComputerToOU")
                        Trace.WriteLine("Moving Computer using current Domain Controller", "MoveComputerToOU")
                    End If
                End If
            End If

            ' The computer is located by cn under the current root; if it is not found,
            ' computerEntry stays unassigned and the move is skipped below.
            Dim foundComputer As SearchResult = Me.FindComputer(ComputerName)
            If foundComputer IsNot Nothing Then
                computerEntry = foundComputer.GetDirectoryEntry
            End If

            Trace.WriteLine("Getting Target OU Entry", "MoveComputerToOU")
            OUEntry = New DirectoryEntry(ldapServer & "/" & Me.StripLDAP(OUPath), Me._Username, Me._Password)

            If Not computerEntry Is Nothing AndAlso Not OUEntry Is Nothing Then
                Try
                    Trace.WriteLine("Moving Computer " & computerEntry.Name & " from " & computerEntry.Parent.Path & " to " & OUEntry.Path, "MoveComputerToOU")
                    ' MoveTo performs the rename on the server. RefreshCache then reloads the
                    ' entry so that the parent path traced next reflects the new location.
                    computerEntry.MoveTo(OUEntry)
                    Trace.WriteLine("Refreshing properties after move", "MoveComputerToOU")
                    computerEntry.RefreshCache()
                    Trace.WriteLine("Current path of Computer is " & computerEntry.Parent.Path, "MoveComputerToOU")

                    bRc = True
                Catch ex As Exception
                    Trace.WriteLine("Unhandled exception", "MoveComputerToOU")
                    Trace.WriteLine(ex.Message, "MoveComputerToOU")
                    Trace.WriteLine(ex.InnerException, "MoveComputerToOU")
                End Try
            Else
                If computerEntry Is Nothing Then
                    Trace.WriteLine("Computer object not available", "MoveComputerTOU")
                ElseIf OUEntry Is Nothing Then
                    Trace.WriteLine("Target OU not available", "MoveComputerToOU")
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("Unhandled exception", "MoveComputerToOU")
            Trace.WriteLine(ex.Message, "MoveComputerToOU")
            Trace.WriteLine(ex.InnerException, "MoveComputerToOU")
        End Try

        ' True only when MoveTo and RefreshCache both completed; every failure is traced and gives
        ' False.
        Return bRc

    End Function

    Public Function GetADProperty(Computername As String) As String

    End Function

    Public Function FindOU(OU As String) As SearchResult

    End Function

    ''' <summary>
    ''' Returns the first object under the root whose samaccountname equals Username, or Nothing.
    ''' </summary>
    Public Function FindUser(Username As String) As SearchResult
        Return Me.FindObject("samaccountname", Username)
    End Function

    Public Function FindComputer(Computername As String) As SearchResult
        Trace.WriteLine("Searching for Computer " & Computername, "FindComputer")
        ' Looks the computer up by cn rather than sAMAccountName, so the plain host name without a
        ' trailing "$" is expected.
        Return Me.FindObject("cn", Computername)
    End Function

    Private Function GetObject(distinguishedName As String) As DirectoryEntry
        Dim objectEntry As DirectoryEntry

        If distinguishedName <> "" Then

            Try
                Trace.WriteLine("Getting Directory Entry for " & distinguishedName, "GetObject")

                If Me._Username <> "" AndAlso Me._Password <> "" Then
                    objectEntry = New DirectoryEntry("LDAP://" & distinguishedName, Me._Username, Me._Password)
                Else
                    objectEntry = New DirectoryEntry("LDAP://" & distinguishedName)
                End If
            Catch ex As Exception
                Trace.WriteLine("Unhandled exception getting Directory Entry for " & distinguishedName & " - " & ex.ToString, "GetObject")
            End Try

        End If

        Return objectEntry

    End Function

    ''' <summary>
    ''' Runs a single-attribute equality search under _Root and returns the first hit. The value is
    ''' escaped, but SearchProperty is inserted into the filter as is. Nothing is returned when the
    ''' root is missing, either argument is empty, nothing matches, or the search throws.
    ''' </summary>
    Private Function FindObject(SearchProperty As String, SearchValue As String) As SearchResult
        Dim foundObject As SearchResult

        If CheckRoot() AndAlso SearchProperty <> "" AndAlso SearchValue <> "" Then

            Try
                Trace.WriteLine("Searching for AD Objects with " & SearchProperty & " = " & SearchValue, "FindObject")
                Dim objectSearcher = New DirectorySearcher(Me._Root, "(" & SearchProperty & "=" & EscapeLdapFilterValue(SearchValue) & ")")
                foundObject = objectSearcher.FindOne
                If Not foundObject Is Nothing Then
                    Trace.WriteLine("Found AD Object at " & foundObject.Path, "FindObject")
                    Return foundObject
                Else
                    Trace.WriteLine("No object found.", "FindObject")
                End If
            Catch ex As Exception
                Trace.WriteLine("Unhandled exception", "FindObject")
                Trace.WriteLine(ex.Message, "FindObject")
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a DirectoryEntry for the first server listed for the site whose name equals
    ''' SiteCode. An empty code, an unknown site, a site without servers, or any exception all give
    ''' Nothing.
    ''' </summary>
    Private Function GetDCForSiteCode(SiteCode As String) As DirectoryEntry
        Dim dcEntry As DirectoryEntry

        If SiteCode <> "" Then
            Trace.WriteLine("Searching for Domain Controllers for Active Directory Site Code " & SiteCode, "GetDCForSiteCode")

            Try
                For Each foundSite As ActiveDirectorySite In ActiveDirectory.Forest.GetCurrentForest().Sites
                    If foundSite.Name = SiteCode Then
                        If foundSite.Servers.Count > 0 Then
                            dcEntry = foundSite.Servers(0).GetDirectoryEntry
                            Trace.WriteLine("Found Domain Controller " & dcEntry.Name & " for Site " & SiteCode, "GetDCForSiteCode")
                        Else
                            Trace.WriteLine("No Domain Controller available for Site " & SiteCode, "GetDCForSiteCode")
                        End If
                    End If
                Next
            Catch ex As Exception
                Trace.WriteLine("Unhandled exception", "GetDCForSiteCode")
                Trace.WriteLine(ex.Message, "GetDCForSiteCode")
                Trace.WriteLine(ex.InnerException, "GetDCForSiteCode")
            End Try
        Else
            Trace.WriteLine("No SiteCode supplied.", "GetDCForSiteCode")
        End If

        Return dcEntry

    End Function

    Private Function StripLDAP(LDAPPath As String) As String
        If LDAPPath.Length >= 7 AndAlso LDAPPath.Substring(0, 7) = "LDAP://" Then
            Return LDAPPath.Substring(7, LDAPPath.Length - 7)
        End If
        Return LDAPPath
    End Function

    Private Function AddLDAP(LDAPPath As String) As String
        If LDAPPath.Length >= 7 AndAlso LDAPPath.Substring(0, 7) = "LDAP://" Then
            Return LDAPPath
        End If
        Return "LDAP://" & LDAPPath
    End Function

    ''' <summary>
    ''' Escapes the RFC 4515 special characters so a value cannot change the structure of a search
    ''' filter. The backslash is replaced first so the backslashes added by later replacements are
    ''' not escaped again. Example: "a*b(c)" becomes "a\2ab\28c\29". A Nothing value is passed
    ''' through unchanged.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

    ''' <summary>
    ''' Gate for every root-based search; it reports whether _Root exists, not whether the server
    ''' can be reached.
    ''' </summary>
    Private Function CheckRoot() As Boolean
        Dim bRc As Boolean = False

        If Not Me._Root Is Nothing Then
            bRc = True
        Else
            Trace.WriteLine("Active Directory Root Entry not available!", "CheckRoot")
        End If

        Return bRc

    End Function
    ''' <summary>
    ''' Returns all subnets which overlap
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOverlappingADSubnets() As List(Of String)

        ' Result List
        Dim overlappingSubnets As New List(Of String)

        ' Dublicate the list of all sites
        Dim listOfSitesA As New List(Of ActiveDirectorySite)
        ' The same site objects are held in two lists so every ordered pair of sites, including a
        ' site paired with itself, can be visited.
        Dim listOfSitesB As New List(Of ActiveDirectorySite)

        For Each foundSite As ActiveDirectorySite In ActiveDirectory.Forest.GetCurrentForest.Sites
            listOfSitesA.Add(foundSite)
            listOfSitesB.Add(foundSite)
        Next

        For Each siteA As ActiveDirectorySite In listOfSitesA
            For Each siteB As ActiveDirectorySite In listOfSitesB
                For Each subnetA As ActiveDirectorySubnet In siteA.Subnets
                    For Each subnetB As ActiveDirectorySubnet In siteB.Subnets
                        ' Pairs of the same site are skipped by comparing ToString names, so
                        ' overlaps between subnets inside one site are never reported.
                        If Not siteA.ToString = siteB.ToString AndAlso SubnetOverlapsSubnet(subnetA.Name, subnetB.Name) Then
                            ' Each overlap is seen twice, once as (A,B) and once as (B,A).
                            ' Checking for the reversed key keeps only the first orientation, in
                            ' the form "siteA:subnetA - siteB:subnetB".
                            If Not overlappingSubnets.Contains(siteB.ToString & ":" & subnetB.Name & " - " & siteA.ToString & ":" & subnetA.Name) Then
                                overlappingSubnets.Add(siteA.ToString & ":" & subnetA.Name & " - " & siteB.ToString & ":" & subnetB.Name)
                            End If
                        End If
                    Next
                Next
            Next
        Next

        Return overlappingSubnets

    End Function

    ''' <summary>
    ''' Returns the SCCM Site Code for the corresponding IPAddress
    ''' </summary>
    ''' <param name="IPAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSCCMSite(IPAddress As String) As String
        ' Resolves an IPv4 address to an SCCM site code in three stages, each run only if the
        ' previous one found nothing: published IP ranges, then the AD site name among the site
        ' objects' roaming boundaries, then subnet-style boundary strings collected during stage
        ' two. It returns "" when there is no System Management container or no match.
        Dim siteCode As String = ""
        Dim ipLong As Long = IPToDecimal(IPAddress)
        Dim bFound As Boolean = False
        Dim ADSitesDictionary As New Dictionary(Of String, String)

        Dim sysMgmt As DirectoryEntry = GetSystemManagement()

        If Not sysMgmt Is Nothing Then
            Trace.WriteLine("Searching for SCCM Site for IP Address " & IPAddress, "GetSCCMSite")

            Dim roamingBoundaryRangeSearcher = New DirectorySearcher(sysMgmt, "(objectClass=mSSMSRoamingBoundaryRange)")

            Trace.WriteLine("Searching within all objects of objectClass mSSMSRoamingBoundaryRange", "GetSCCMSite")

            ' mSSMSRangedIPLow and mSSMSRangedIPHigh are read as parallel multi-valued attributes:
            ' index i of each forms one inclusive range in the numeric form produced by
            ' IPToDecimal. The first mSSMSSiteCode value of the matching object is the result.
            For Each result As SearchResult In roamingBoundaryRangeSearcher.FindAll
                For i = 0 To result.Properties("mSSMSRangedIPLow").Count - 1
                    Dim objFromIP As Long = Convert.ToInt64(result.Properties("mSSMSRangedIPLow")(i))
                    Dim objToIP As Long = Convert.ToInt64(result.Properties("mSSMSRangedIPHigh")(i))
                    If ipLong >= objFromIP AndAlso ipLong <= objToIP Then
                        bFound = True
                        siteCode = result.Properties("mSSMSSiteCode")(0)
                        Trace.WriteLine("Found SCCM Site " & siteCode & " for IP Address " & IPAddress, "GetSCCMSite")
                        Exit For
                    End If
                Next
                If bFound Then
                    Exit For
                End If
            Next

            If Not bFound Then
                Trace.WriteLine("Not found within objects of objectClass mSSMSRoamingBoundaryRange.", "GetSCCMSite")

                ' Stage two runs only when the address maps to an AD site. When GetSite returns
                ' "", ADSitesDictionary also stays empty, so stage three cannot match either.
                Dim siteName As String = GetSite(IPAddress)
                If siteName <> "" Then
                    Dim siteSearcher = New DirectorySearcher(sysMgmt, "(objectClass=mSSMSSite)")

                    Trace.WriteLine("Searching within all objects of objectClass = mSSMSSite", "GetSCCMSite")

                    For Each result As SearchResult In siteSearcher.FindAll
                        ' While looking for the AD site name, each boundary string whose text
                        ' before its first dot is numeric (an IP-style boundary) is remembered
                        ' with the owning site code. The first site code seen for a given boundary
                        ' is kept. Collection stops at the first name match, so boundaries after
                        ' that point are never recorded.
                        For Each prop As String In result.Properties("mSSMSRoamingBoundaries")
                            If prop = siteName Then
                                bFound = True
                                siteCode = result.Properties("mSSMSSiteCode")(0)
                                Trace.WriteLine("Found SCCM Site " & siteCode & " for IP Address " & IPAddress, "GetSCCMSite")
                                Exit For
                            ElseIf prop.IndexOf(".") > 0 AndAlso IsNumeric(prop.Substring(0, prop.IndexOf("."))) AndAlso Not ADSitesDictionary.ContainsKey(prop) Then
                                ADSitesDictionary.Add(prop, result.Properties("mSSMSSiteCode")(0))
                            End If
                        Next
                        If bFound Then
                            Exit For
                        End If
                    Next
                End If

            End If

            If Not bFound Then
                Trace.WriteLine("Active Directory site not found in objects of objectClass mSSMSSite.", "GetSCCMSite")
                Trace.WriteLine("Loop again through Property mSSMSRoamingBoundaries interpreting IP Subnets.", "GetSCCMSite")

                ' Builds candidate boundary addresses from the host address: its /24, /16 and /8
                ' network addresses, then six last-octet candidates. The address must be a dotted
                ' quad, because all four parts are indexed directly.
                Dim ipAddressByteArray() As String = IPAddress.Split("."c)
                Dim searchList As New ArrayList
                searchList.Add(ipAddressByteArray(0) & "." & ipAddressByteArray(1) & "." & ipAddressByteArray(2) & ".0")
                searchList.Add(ipAddressByteArray(0) & "." & ipAddressByteArray(1) & ".0.0")
                searchList.Add(ipAddressByteArray(0) & ".0.0.0")

                ' For each i from 2 to 7, the last octet is reduced by one and rounded down to a
                ' multiple of 256/i; CInt then rounds fractional results. Example for a last octet
                ' of 100 (reduced to 99): i=2 gives 0, i=3 gives 85, i=4 gives 64, i=5 gives 51,
                ' i=6 gives 85, i=7 gives 73. A last octet of 0 stays 0.
                For i = 2 To 7
                    Dim tempInt As Integer = Convert.ToInt32(ipAddressByteArray(3))
                    If tempInt > 0 Then
                        tempInt -= 1
                        tempInt = CInt(Math.Floor(tempInt / (256 / i)) * (256 / i))
                    End If
                    searchList.Add(ipAddressByteArray(0) & "." & ipAddressByteArray(1) & "." & ipAddressByteArray(2) & "." & tempInt)
                Next

                ' Candidates are tried in list order, so the /24 network address beats the /16 and
                ' /8 ones, which beat the divided-octet forms.
                For Each entry As String In searchList
                    If ADSitesDictionary.ContainsKey(entry) Then
                        siteCode = ADSitesDictionary(entry)
                        bFound = True
                        Exit For
                    End If
                Next
            End If

            If Not bFound Then
                Trace.WriteLine("Could not find SCCM Site for IP Address " & IPAddress, "GetSCCMSite")
            End If
        End If

        Return siteCode
    End Function

    ''' <summary>
    ''' Follows the same three stages as GetSCCMSite but returns mSSMSAssignmentSiteCode instead of
    ''' mSSMSSiteCode.
    ''' </summary>
    Public Function GetSCCMAssignedSite(IPAddress As String) As String
        Dim siteCode As String = ""
        Dim ipLong As Long = IPToDecimal(IPAddress)
        Dim bFound As Boolean = False
        Dim ADSitesDictionary As New Dictionary(Of String, String)

        Dim sysMgmt As DirectoryEntry = GetSystemManagement()

        If Not sysMgmt Is Nothing Then
            Trace.WriteLine("Searching for SCCM AssignedSite for IP Address " & IPAddress, "GetSCCMAssignedSite")

            Dim roamingBoundaryRangeSearcher = New DirectorySearcher(sysMgmt, "(objectClass=mSSMSRoamingBoundaryRange)")

            Trace.WriteLine("Searching within all objects of objectClass mSSMSRoamingBoundaryRange", "GetSCCMAssignedSite")

            For Each result As SearchResult In roamingBoundaryRangeSearcher.FindAll
                For i = 0 To result.Properties("mSSMSRangedIPLow").Count - 1
                    Dim objFromIP As Long = Convert.ToInt64(result.Properties("mSSMSRangedIPLow")(i))
                    Dim objToIP As Long = Convert.ToInt64(result.Properties("mSSMSRangedIPHigh")(i))
                    If ipLong >= objFromIP AndAlso ipLong <= objToIP Then
                        ' A matching range whose object lacks mSSMSAssignmentSiteCode throws on
                        ' the index. The empty Catch swallows this, and the scan goes on with the
                        ' next range and object.
                        Try
                            siteCode = result.Properties("mSSMSAssignmentSiteCode")(0)
                            bFound = True
                            Trace.WriteLine("Found SCCM Site " & siteCode & " for IP Address " & IPAddress, "GetSCCMAssignedSite")
                            Exit For
                        Catch ex As Exception

                        End Try
                    End If
                Next
                If bFound Then
                    Exit For
                End If
            Next

            If Not bFound Then
                Trace.WriteLine("Not found within objects of objectClass mSSMSRoamingBoundaryRange.", "GetSCCMAssignedSite")

                Dim siteName As String = GetSite(IPAddress)

                If siteName <> "" Then
                    Dim siteSearcher = New DirectorySearcher(sysMgmt, "(objectClass=mSSMSSite)")

                    Trace.WriteLine("Searching within all objects of objectClass = mSSMSSite", "GetSCCMAssignedSite")

                    For Each result As SearchResult In siteSearcher.FindAll
                        For Each prop As String In result.Properties("mSSMSRoamingBoundaries")
                            If prop = siteName Then
                                bFound = True
                                ' Unlike the range stage, this read is not wrapped in a Try, so a
                                ' site object without mSSMSAssignmentSiteCode makes the exception
                                ' leave the method.
                                siteCode = result.Properties("mSSMSAssignmentSiteCode")(0)
                                Trace.WriteLine("Found SCCM AssignedSite " & siteCode & " for IP Address " & IPAddress, "GetSCCMAssignedSite")
                                Exit For
                            ElseIf prop.IndexOf(".") > 0 AndAlso IsNumeric(prop.Substring(0, prop.IndexOf("."))) AndAlso Not ADSitesDictionary.ContainsKey(prop) Then
                                ADSitesDictionary.Add(prop, result.Properties("mSSMSAssignmentSiteCode")(0))
                            End If
                        Next
                        If bFound Then
                            Exit For
                        End If
                    Next
                End If
            End If

            If Not bFound Then
                Trace.WriteLine("Active Directory site not found in objects of objectClass mSSMSSite.", "GetSCCMSite")
                Trace.WriteLine("Loop again through Property mSSMSRoamingBoundaries interpreting IP Subnets.", "GetSCCMSite")
                ' Same candidate list as in GetSCCMSite; see the worked example there for the
                ' divided last-octet values.
                Dim ipAddressByteArray() As String = IPAddress.Split("."c)
                Dim searchList As New ArrayList

                searchList.Add(ipAddressByteArray(0) & "." & ipAddressByteArray(1) & "." & ipAddressByteArray(2) & ".0")
                searchList.Add(ipAddressByteArray(0) & "." & ipAddressByteArray(1) & ".0.0")
                searchList.Add(ipAddressByteArray(0) & ".0.0.0")

                For i = 2 To 7
                    Dim tempInt As Integer = Convert.ToInt32(ipAddressByteArray(3))
                    If tempInt > 0 Then
                        tempInt -= 1
                        tempInt = CInt(Math.Floor(tempInt / (256 / i)) * (256 / i))
                    End If
                    searchList.Add(ipAddressByteArray(0) & "." & ipAddressByteArray(1) & "." & ipAddressByteArray(2) & "." & tempInt)
                Next

                For Each entry As String In searchList
                    If ADSitesDictionary.ContainsKey(entry) Then
                        siteCode = ADSitesDictionary(entry)
                        bFound = True
                        Exit For
                    End If
                Next
            End If

            If Not bFound Then
                Trace.WriteLine("Could not find SCCM AssignedSite for IP Address " & IPAddress, "GetSCCMAssignedSite")
            End If

        End If

        Return siteCode
    End Function

    ''' <summary>
    ''' Returns the mSSMSMPName of the first management point flagged as default for the given site
    ''' code, or "" when none is published or the System Management container is missing. The site
    ''' code is escaped before it enters the filter.
    ''' </summary>
    Public Function GetSCCMSiteServer(siteCode As String) As String
        Dim sitesystem As String = ""

        Trace.WriteLine("Find SCCM Site Server for Site Code " & siteCode, "GetSCCMSiteServer")

        Dim sysMgmt As DirectoryEntry = GetSystemManagement()

        If Not sysMgmt Is Nothing Then
            Dim siteSearcher = New DirectorySearcher(sysMgmt, "(&(objectClass=mSSMSManagementPoint)(mSSMSDefaultMP=TRUE)(mSSMSSiteCode=" & EscapeLdapFilterValue(siteCode) & "))")
            Dim objectResult As SearchResult = siteSearcher.FindOne()

            If Not objectResult Is Nothing Then
                sitesystem = objectResult.Properties("mSSMSMPName")(0).ToString
                Trace.WriteLine("Found Site Server " & sitesystem & " for Site Code " & siteCode, "GetSCCMSiteServer")
            End If

        Else
            Trace.WriteLine("No System Management Object found", "GetSCCMSiteServer")
        End If

        Return sitesystem

    End Function

    ''' <summary>
    ''' Collects the first mSSMSMPName value of every server locator point object under System
    ''' Management; the list is empty when the container cannot be found.
    ''' </summary>
    Public Function GetSCCMServerLocatorPoints() As List(Of String)
        Trace.WriteLine("Find all SCCM Server Locator Points in Active Directory", "GetSCCMServerLocatorPoints")

        Dim sysMgmt As DirectoryEntry = GetSystemManagement()
        Dim sitesystems As New List(Of String)

        If Not sysMgmt Is Nothing Then
            Dim slpSearcher = New DirectorySearcher(sysMgmt, "(objectClass=mSSMSServerLocatorPoint)")

            For Each objectResult As SearchResult In slpSearcher.FindAll
                sitesystems.Add(objectResult.Properties("mSSMSMPName")(0).ToString)
                Trace.WriteLine("Found SLP: " & objectResult.Properties("mSSMSMPName")(0).ToString, "GetSCCMServerLocatorPoints")
            Next
        Else
            Trace.WriteLine("No System Management Object found", "GetSCCMServerLocatorPoints")
        End If

        Return sitesystems

    End Function

    ''' <summary>
    ''' Finds the first object whose CN is "System Management" beneath the root; all SCCM lookups
    ''' search under this entry. It returns Nothing when the root is missing or no such object
    ''' exists.
    ''' </summary>
    Private Function GetSystemManagement() As DirectoryEntry
        Dim sysMgmt As DirectoryEntry

        If CheckRoot() Then
            Dim sysMgmtSearcher = New DirectorySearcher(Me._Root, "(CN=System Management)")
            Dim sysMgmtResult = sysMgmtSearcher.FindOne()
            If Not sysMgmtResult Is Nothing Then
                sysMgmt = sysMgmtResult.GetDirectoryEntry()
                Trace.WriteLine("Found ""System Management"" OU at " & sysMgmt.Path, "GetSystemManagement")
            Else
                Trace.WriteLine("OU ""System Management"" could not be found", "GetSystemManagement")
            End If
        End If

        Return sysMgmt

    End Function

    ''' <summary>
    ''' Method to return either DistinguishedName or GUID 
    ''' as a string for a user, group, computer etc
    ''' </summary>
    ''' <param name="objectCls"></param>
    ''' <param name="returnValue"></param>
    ''' <param name="objectName"></param>
    ''' <param name="LdapDomain"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetObjectDistinguishedName(objectCls As objectClass, returnValue As returnType, objectName As String, LdapDomain As String) As String

        Dim objectPath, result As String
        result = String.Empty
        objectPath = "LDAP://" & LdapDomain

        Dim Domain As DirectoryEntry = New DirectoryEntry(objectPath)
        Dim Searcher As DirectorySearcher = New DirectorySearcher(Domain)
        Dim filterName As String = EscapeLdapFilterValue(objectName)

        Select Case objectCls
            Case objectClass.user
                ' Users match on cn or sAMAccountName; groups and computers match on cn or dn. The
                ' escaped name is used in both alternatives.
                Searcher.Filter = "(&(objectClass=user)(|(cn=" & filterName & ")(sAMAccountName=" & filterName & ")))"
            Case objectClass.group
                Searcher.Filter = "(&(objectClass=group)(|(cn=" & filterName & ")(dn=" & filterName & ")))"
            Case objectClass.computer
                Searcher.Filter = "(&(objectClass=computer)(|(cn=" & filterName & ")(dn=" & filterName & ")))"
        End Select

        Dim results As SearchResult = Searcher.FindOne
        If results Is Nothing Then
            Throw New NullReferenceException("Unable to locate the distinguishedname for the object " & objectName & " in the " & LdapDomain & " domain")
        Else
            Dim ent As DirectoryEntry = results.GetDirectoryEntry
            If returnValue.Equals(returnType.distinguishedName) Then
                result = "LDAP://" + ent.Properties("distinguishedName").Value
            ElseIf returnValue.Equals(returnType.ObjectGUID) Then
                result = ent.Guid.ToString()
            End If
        End If

        Domain.Close()
        Domain.Dispose()
        Searcher.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Converts a distinguishedname of a
    ''' user, group, computer to a GUID as a string
    ''' </summary>
    ''' <param name="objectDN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertDNtoGUID(objectDN As String) As String
        Dim retVal As String = ""

        If Exists(objectDN) Then
            Dim ent As DirectoryEntry = New DirectoryEntry("LDAP://" + objectDN)
            retVal = ent.Guid.ToString
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' You can use GUID's as a filter but you need to 
    ''' convert to supported syntax first
    ''' </summary>
    ''' <param name="objectGuid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertGuidToOctetString(objectGuid As String) As String
        ' Produces the escaped octet-string form used to match objectGUID in an LDAP filter. The
        ' bytes follow Guid.ToByteArray order, which reverses the first three fields. Example:
        ' "01020304-0506-0708-090a-0b0c0d0e0f10" becomes
        ' "\04\03\02\01\06\05\08\07\09\0a\0b\0c\0d\0e\0f\10". The input must be a GUID string that
        ' System.Guid can parse.
        Dim Guid As System.Guid = New System.Guid(objectGuid)
        Dim byteGuid As Object = Guid.ToByteArray()
        Dim queryGuid As String = ""

        For Each byteValue As Byte In byteGuid
            queryGuid += "\" + byteValue.ToString("x2")
        Next

        Return queryGuid

    End Function

    ''' <summary>
    ''' Return the distinguished name from objectGUID
    ''' </summary>
    ''' <param name="GUID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertGuidToDn(GUID As String) As String

        ' Binds directly through the "<GUID=...>" path form, so no search is needed, and returns
        ' the object's distinguishedName value.
        Dim dirEnt As New DirectoryEntry("LDAP://<GUID=" + GUID + ">")
        Return dirEnt.Properties("distinguishedName").Value

    End Function

    ''' <summary>
    ''' Any Single String type value
    ''' </summary>
    ''' <param name="attributeName"></param>
    ''' <param name="objectDN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AttributeValuesSingleString(attributeName As String, objectDN As String) As String

        Dim ent As DirectoryEntry = New DirectoryEntry(objectDN)
        Dim aString As String = Convert.ToString(ent.Properties(attributeName).Value)
        ent.Close()
        ent.Dispose()
        Return aString

    End Function

    ''' <summary>
    ''' Return a list of currently used attributes, for things like COM values
    ''' or exchange server values for instance
    ''' </summary>
    ''' <param name="objectDn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUsedAttributes(objectDn As String) As ArrayList
        ' Lists the attribute names held in the entry's property cache, which are the attributes
        ' that currently have values on the object.
        Dim de As New DirectoryEntry("LDAP://" + objectDn)
        Dim props As ArrayList = New ArrayList
        For Each buf As String In de.Properties.PropertyNames
            props.Add(buf)
        Next
        Return props
    End Function

    ''' <summary>
    ''' Make sure object exists before attempting to use it
    ''' </summary>
    ''' <param name="objectPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Exists(objectPath As String) As Boolean
        Exists = False
        If DirectoryEntry.Exists("LDAP://" + objectPath) Then Exists = True
    End Function

    ''' <summary>
    ''' Checks if IP Address is within subnet
    ''' </summary>
    ''' <param name="IPAddress"></param>
    ''' <param name="subnet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IPInSubnet(IPAddress As String, subnet As String) As Boolean
        Dim bRc As Boolean = False

        Trace.WriteLine("Check if IP " & IPAddress & " is within subnet " & subnet, "IPInSubnet")

        Dim subnetSplit As String() = subnet.Split("/"c)

        If subnetSplit.Length = 2 Then

            Dim ipLong, subnetStart, subnetEnd, maxSubnetLong As Long
            Dim mask As Integer
            ipLong = IPToDecimal(IPAddress)
            mask = Integer.Parse(subnetSplit(1))
            Dim addressDifference As Integer = Convert.ToInt32(Math.Pow(2, 32 - mask) - 1)
            subnetStart = IPToDecimal(subnetSplit(0))
            subnetEnd = subnetStart + addressDifference
            maxSubnetLong = Convert.ToInt64(Math.Pow(2, 31)) - 1

            If subnetStart <= ipLong AndAlso ipLong <= subnetEnd AndAlso addressDifference <= maxSubnetLong Then
                bRc = True
                Trace.WriteLine("IP " & IPAddress & " is within subnet " & subnet, "IPInSubnet")
            End If
        End If

        If bRc = False Then
            Trace.WriteLine("IP " & IPAddress & " is not within subnet " & subnet, "IPInSubnet")
        End If

        Return bRc

    End Function

    ''' <summary>
    ''' Convert IPAddress into decimal value
    ''' </summary>
    ''' <param name="IPAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IPToDecimal(IPAddress As String) As Long

        Dim IPBytes As String() = IPAddress.Split("."c)
        Dim ipLong As Long = Convert.ToInt64(Integer.Parse(IPBytes(0)) * Math.Pow(2, 24) + (Integer.Parse(IPBytes(1)) * Math.Pow(2, 16) + (Integer.Parse(IPBytes(2)) * Math.Pow(2, 8) + Integer.Parse(IPBytes(3)))))

        Trace.WriteLine("Parsed IP Address " & IPAddress & " to " & ipLong.ToString, "IPToDecimal")

        Return ipLong

    End Function

    ''' <summary>
    ''' Checks if the first subnet overlaps the other
    ''' </summary>
    ''' <param name="Subnet1"></param>
    ''' <param name="Subnet2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SubnetOverlapsSubnet(Subnet1 As String, Subnet2 As String)

        ' Both arguments must be CIDR strings with a "/", since index 1 of each split is read
        ' without a check.
        Dim SubnetBytesA As String() = Subnet1.Split("/"c)
        Dim SubnetBytesB As String() = Subnet2.Split("/"c)

        ' get the mask as integer
        Dim SubnetMaskA As Integer = Integer.Parse(SubnetBytesA(1))
        Dim SubnetMaskB As Integer = Integer.Parse(SubnetBytesB(1))


        Dim SubnetAddressDiffA As Integer = Convert.ToInt32(Math.Pow(2, 32 - SubnetMaskA) - 1)
        Dim SubnetAddressDiffB As Integer = Convert.ToInt32(Math.Pow(2, 32 - SubnetMaskB) - 1)

        Dim SubnetStartADecimal As Long = IPToDecimal(SubnetBytesA(0))
        Dim SubnetStartBDecimal As Long = IPToDecimal(SubnetBytesB(0))

        Dim SubnetEndADecimal As Long = SubnetStartADecimal + SubnetAddressDiffA
        Dim SubnetEndBDecimal As Long = SubnetStartBDecimal + SubnetAddressDiffB

        If (SubnetStartADecimal < SubnetStartBDecimal AndAlso SubnetEndADecimal < SubnetStartBDecimal) OrElse
                (SubnetStartADecimal > SubnetEndBDecimal AndAlso SubnetEndADecimal > SubnetEndBDecimal) Then
            Return False
        Else
            Return True
        End If

    End Function

End Class
