Imports SelraVik.MDT.Web.MyRes.MDTResources

''' <summary>
''' The packages of one identity ("PackageID:ProgramName", the form MDT stores), given by
''' IdentityType and IdentityID; every action checks the Packages rights of that identity. Packages
''' are typed or found in the site database of an SCCM 2007 site (ProviderVersion 4.x).
''' </summary>
<Authorize()> _
Public Class PackagesController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Settings_PackageService holds the identity's package list. Every read and write below goes
    ''' through it, keyed by IdentityType and IdentityID, and also by Sequence for single entries.
    ''' </summary>
    Private Context As New Settings_PackageService
    ''' <summary>
    ''' Supplies the site records (site code, provider version and database connection details),
    ''' which only Search and _Search use.
    ''' </summary>
    Private SCCMSiteContext As New Areas.Admin.SCCMSiteService
    ''' <summary>
    ''' Two kinds of check are used: GetAccessLevelSet returns the flag set of every area of the
    ''' identity, and HasAccess tests one area against one level.
    ''' </summary>
    Private access As AccessService = New AccessService
    Dim logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ' GET: /Packages/<IdentityType>/<IdentityID>
    Function Index(ByVal IdentityType As String, ByVal IdentityID As Integer) As ActionResult
        logger.Info("Request to show list of Packages for Identity {0} ({1}).", IdentityType, IdentityID)

        ' The whole flag set is fetched here, not a single HasAccess test, because the same set
        ' also drives the Add, Modify and Delete flags of the model.
        Dim identityAccess = access.GetAccessLevelSet(User, IdentityType, IdentityID)
        ' Any Packages flag opens the list, but a set Deny bit closes it whatever else is set; for
        ' example, Read combined with Deny still leads to NoAccess.
        If identityAccess.Packages = AccessService.AccessLevel.None OrElse (identityAccess.Packages And AccessService.AccessLevel.Deny) <> 0 Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Dim elementList = New Settings_ElementListModel
        elementList.IdentityType = IdentityType
        elementList.IdentityID = IdentityID
        elementList.ElementType = "Packages"
        ' The entries are read into a list here, before the view renders.
        elementList.Elements = Context.GetList(IdentityType, IdentityID).ToList()
        ' These flags only decide which controls the view offers. Each action checks again.
        elementList.Add = ((identityAccess.Packages And AccessService.AccessLevel.Create) <> 0)
        elementList.Modify = ((identityAccess.Packages And AccessService.AccessLevel.Write) <> 0)
        elementList.Delete = ((identityAccess.Packages And AccessService.AccessLevel.Delete) <> 0)

        Return PartialView(elementList)
    End Function

    ''' <summary>
    ''' Show needs the Read bit itself, whereas Index lets in any non-denied flag, so a user with
    ''' only Create sees the list but is sent to NoAccess here.
    ''' </summary>
    Function Show(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As ActionResult
        logger.Info("Request to show Package entry ""{0}"" for Identity {1} ({2}).", Sequence, IdentityType, IdentityID)

        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Packages, AccessService.AccessLevel.Read) Then
            Return PartialView(Context.Get(IdentityType, IdentityID, Sequence))
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
    End Function

    ' POST: /Packages/Create/<IdentityType>/<IdentityID>
    <HttpPost()> _
    Function Create(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Package As String) As ActionResult
        logger.Info("Request to add new Package ""{0}"" to list of Packages for Identity {1} ({2}).", Package, IdentityType, IdentityID)

        ' Only the Create bit is tested. In VB a Nothing string compares equal to "", so a missing
        ' or blank Package adds nothing, yet the user is still sent back to the list.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Packages, AccessService.AccessLevel.Create) Then
            If Package <> "" Then
                Context.Add(IdentityType, IdentityID, Package)
            End If
            ' The named route "Packages" with IdentityType and IdentityID leads back to the list
            ' that Index shows.
            Return RedirectToRoute("Packages", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
    End Function

    ''' <summary>
    ''' Edit loads the entry at Sequence and puts its value into both OldPackage and Package, so the
    ''' form carries the value it started from next to the one the user changes.
    ''' </summary>
    Function Edit(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As ActionResult
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Packages, AccessService.AccessLevel.Write) Then
            Dim entry = Context.Get(IdentityType, IdentityID, Sequence)
            Dim formModel = New Settings_PackageFormModel
            formModel.ID = entry.ID
            formModel.Type = entry.Type
            formModel.Sequence = entry.Sequence
            formModel.OldPackage = entry.Value
            formModel.Package = entry.Value

            Return PartialView(formModel)
        Else
            Return RedirectToAction("NoAccess", "Home")
        End If
    End Function

    <HttpPost()> _
    Function Update(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Package As String, ByVal SaveChanges As String) As ActionResult
        ' SaveChanges is compared with the Cancel caption of the resources; on Cancel the access
        ' check and the save are both skipped and the list is shown again.
        If SaveChanges <> Cancel Then
            logger.Info("Request to update Package at sequence position ""{0}"" from list of Packages for Identity {1} ({2}) to value ""{3}"".", Sequence, IdentityType, IdentityID, Package)

            If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Packages, AccessService.AccessLevel.Write) Then
                ' String.IsNullOrEmpty treats a blank and a missing value alike, and in both cases
                ' the entry keeps its old value.
                If Not String.IsNullOrEmpty(Package) Then
                    Context.Edit(IdentityType, IdentityID, Sequence, Package)
                End If
            Else
                Return RedirectToAction("NoAccess", "Home")
            End If
        End If

        Return RedirectToRoute("Packages", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
    End Function

    ''' <summary>
    ''' UpdateSequence handles the list form: Packages holds every posted field, EditSequence the
    ''' caption of the pressed button and NewPackage the text typed into the add field.
    ''' </summary>
    <HttpPost()> _
    Function UpdateSequence(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Packages As FormCollection, ByVal EditSequence As String, ByVal NewPackage As String) As ActionResult
        Dim identityAccess = access.GetAccessLevelSet(User, IdentityType, IdentityID)
        ' This is the same gate as in Index; the Create and Write bits are tested later, each for
        ' its own branch.
        If identityAccess.Packages = AccessService.AccessLevel.None OrElse (identityAccess.Packages And AccessService.AccessLevel.Deny) <> 0 Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        ' A typed package wins over reordering, as in the other lists.
        If Not String.IsNullOrEmpty(NewPackage) AndAlso EditSequence <> Cancel Then
            ' Create repeats its own Create check, so Write alone does not let a typed package
            ' through.
            Return Create(IdentityType, IdentityID, NewPackage)
        End If

        ' When no new package applies and the button is not Save, for example Cancel, nothing is
        ' stored and the list is shown again.
        If EditSequence = Save Then
            If (identityAccess.Packages And AccessService.AccessLevel.Write) <> 0 Then
                ' The posted order of the "Elements" fields is the new order.
                Dim packageList As New List(Of Settings_PackageModel)
                ' Keys(i) and Item(i) use the same index, so each value stays with its key.
                ' Sequence is i + 1 over all posted keys, not only the Elements ones: a first key
                ' without "Elements" followed by two keys with it gives sequences 2 and 3. Type is
                ' the first character of IdentityType.
                For i = 0 To Packages.AllKeys.Count - 1
                    If Packages.Keys(i).Contains("Elements") Then
                        packageList.Add(New Settings_PackageModel With {.ID = IdentityID, .Type = Left(IdentityType, 1), .Sequence = i + 1, .Value = Packages.Item(i)})
                    End If
                Next
                ' The rebuilt list goes to the service in one call, in posted order.
                Context.EditSequence(IdentityType, IdentityID, packageList)
            Else
                logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home")
            End If
        End If

        Return RedirectToRoute("Packages", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
    End Function

    <HttpPost()> _
    Function Delete(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As ActionResult
        logger.Info("Request to delete Package at sequence position ""{0}"" from list of Packages for Identity {1} ({2}).", Sequence, IdentityType, IdentityID)

        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Packages, AccessService.AccessLevel.Delete) Then
            Context.Delete(IdentityType, IdentityID, Sequence)
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
        Return RedirectToRoute("Packages", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
    End Function

    ''' <summary>
    ''' The search form: the SCCM 2007 sites (ProviderVersion 4.x) whose site databases can be
    ''' searched.
    ''' </summary>
    Function Search(ByVal IdentityType As String, ByVal IdentityID As Integer, Optional ByVal searchstring As String = "") As ActionResult
        ' The identity and the search text reach the view through ViewBag; PartialView gets no
        ' model.
        ViewBag.Searchstring = searchstring
        ViewBag.IdentityID = IdentityID
        ViewBag.IdentityType = IdentityType
        ViewBag.SCCMSites = (From s In SCCMSiteContext.GetSCCMSites()
                             Where s.ProviderVersion.StartsWith("4")
                             Order By s.SiteCode).ToList

        Return PartialView()
    End Function

    ''' <summary>
    ''' The programs and their packages in the site database of the given site.
    ''' </summary>
    <GridAction()> _
    Function _Search(Optional ByVal SiteCode As String = "", Optional ByVal searchstring As String = "") As ActionResult
        ' The default empty SiteCode is looked up like any other code; when no site matches, the
        ' method ends at the Nothing below.
        Dim SCCMSite = SCCMSiteContext.GetSCCMSite(SiteCode)

        If Not SCCMSite Is Nothing Then
            ' The site record supplies both the database to search and how to log in: integrated
            ' security or the stored user name and password, as DBIntegratedSecurity says.
            Dim packages = New PackageService().Search(SCCMSite.DBServer, SCCMSite.DBName, SCCMSite.DBIntegratedSecurity, SCCMSite.DBUsername, SCCMSite.DBPassword, searchstring)
            ' GridModel wraps the rows for the Telerik grid, and the GridAction attribute turns it
            ' into the grid's data response.
            Return View(New GridModel(Of PackageListModel)(packages))
        End If

        ' An unknown site code yields no grid data.
        Return Nothing
    End Function

    ''' <summary>
    ''' Each checked "PackageID:ProgramName" value is added in posted order with one Context.Add
    ''' call; a Nothing list adds nothing but still returns the URL.
    ''' </summary>
    Function _SelectPackages(ByVal IdentityID As Integer, ByVal IdentityType As String, checkedPackages As List(Of String)) As ActionResult
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Packages, AccessService.AccessLevel.Create) Then
            If checkedPackages IsNot Nothing Then
                For Each package In checkedPackages
                    Context.Add(IdentityType, IdentityID, package)
                Next
            End If
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
        ' The answer is JSON whose redirect field holds the URL of the package list; .area = ""
        ' keeps that URL out of any area the request came from.
        Return Json(New With {.redirect = Url.Action("Index", "Packages", New With {.IdentityID = IdentityID, .IdentityType = IdentityType, .area = ""})})
    End Function

End Class
