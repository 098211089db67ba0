' Serves each identity's application list as partial views and handles adding, replacing,
' reordering and deleting entries. Each entry is keyed by identity type, identity ID and sequence
' position. The actions that read or change entries first ask AccessService for the user's rights
' on the Applications configuration, and send refused requests to Home/NoAccess. Editing runs Edit
' and then Update, while picking from a catalogue runs Search, then _Search to fill the grid, then
' either _SelectApplications for bulk adds or _SelectApplication, which leads back into Edit with
' the chosen ID. Successful writes redirect to the "Applications" route so the list is shown
' again, and Cancel and Save, compared against posted button values, resolve through the imported
' MDTResources module.
Imports SelraVik.MDT.Web.MyRes.MDTResources

''' <summary>
''' Controller to manage MDT settings
''' </summary>
<Authorize()> _
Public Class ApplicationsController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Store for the per-identity application entries; all reads and writes of entries in the
    ''' actions go through it.
    ''' </summary>
    Private Context As New Settings_ApplicationService
    ''' <summary>
    ''' Supplies the site records, including their database connection details, used by Search and
    ''' _Search.
    ''' </summary>
    Private SCCMSiteContext As New Areas.Admin.SCCMSiteService
    Private access As AccessService = New AccessService
    Dim logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ' GET: /Applications/Index/<IdentityType>/<IdentityID>
    ''' <summary>
    ''' Presents a list of current MDT applications
    ''' </summary>
    ''' <returns>List of applications</returns>
    Function Index(ByVal IdentityType As String, ByVal IdentityID As Integer) As ActionResult
        logger.Info("Request to show list of Applications for Identity {0} ({1}).", IdentityType, IdentityID)

        ' The Applications member is a flag set: the list is refused when it is None or carries
        ' the Deny bit, and the Create, Write and Delete bits decide which buttons the view
        ' offers.
        Dim identityAccess = access.GetAccessLevelSet(User, IdentityType, IdentityID)
        If identityAccess.Applications = AccessService.AccessLevel.None OrElse (identityAccess.Applications And AccessService.AccessLevel.Deny) <> 0 Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Dim elementList = New Settings_ElementListModel
        elementList.IdentityType = IdentityType
        elementList.IdentityID = IdentityID
        elementList.ElementType = "Applications"

        ' ToList runs the query here so the view receives a materialized list.
        elementList.Elements = Context.GetList(IdentityType, IdentityID).ToList()
        elementList.Add = ((identityAccess.Applications And AccessService.AccessLevel.Create) <> 0)
        elementList.Modify = ((identityAccess.Applications And AccessService.AccessLevel.Write) <> 0)
        elementList.Delete = ((identityAccess.Applications And AccessService.AccessLevel.Delete) <> 0)

        Return PartialView(elementList)
    End Function

    ''' <summary>
    ''' Needs only Read; the entry is fetched by its sequence position within the identity's list.
    ''' </summary>
    Function Show(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As ActionResult
        logger.Info("Request to show Application entry ""{0}"" for Identity {1} ({2}).", Sequence, IdentityType, IdentityID)

        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Applications, AccessService.AccessLevel.Read) Then
            Dim entry = Context.Get(IdentityType, IdentityID, Sequence)
            Return PartialView(entry)
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

    End Function

    ' GET: /Applications/New/<IdentityType>/<IdentityID>
    Function [New]() As ActionResult
        Return Nothing
    End Function

    ' POST: /Applications/Create/<IdentityType>/<IdentityID>
    <HttpPost()> _
    Function Create(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Application As String) As ActionResult
        logger.Info("Request to add new Application ""{0}"" to list of Applications for Identity {1} ({2}).", Application, IdentityType, IdentityID)

        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Applications, AccessService.AccessLevel.Create) Then
            ' In Visual Basic a Nothing string compares equal to "", so a missing or empty name
            ' adds nothing yet still redirects back to the list.
            If Application <> "" Then
                Context.Add(IdentityType, IdentityID, Application)
            End If
            Return RedirectToRoute("Applications", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

    End Function

    ' GET: /Applications/Edit/<IdentityType>/<IdentityID>/<Sequence>?NewApplication=<string>
    ' Form to edit an entry
    Function Edit(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer, Optional ByVal NewApplication As String = "", Optional ByVal NewApplicationID As String = "") As ActionResult
        ' The stored entry is copied into the form model, and OldApplication always keeps the
        ' stored name so the view can show what is being replaced. When NewApplication is given,
        ' as after _SelectApplication, the chosen ID and name replace the stored ones in the form
        ' only; nothing is saved until Update.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Applications, AccessService.AccessLevel.Write) Then
            Dim entry = Context.Get(IdentityType, IdentityID, Sequence)
            Dim formModel = New Settings_ApplicationFormModel
            formModel.ID = entry.ID
            formModel.Type = entry.Type
            formModel.Sequence = entry.Sequence
            formModel.OldApplication = entry.Application
            If String.IsNullOrEmpty(NewApplication) Then
                formModel.ApplicationID = entry.ApplicationID
                formModel.Application = entry.Application
            Else
                formModel.ApplicationID = NewApplicationID
                formModel.Application = NewApplication
            End If

            Return PartialView(formModel)
        Else
            Return RedirectToAction("NoAccess", "Home")
        End If
    End Function

    ' POST: /Applications/Update
    <HttpPost()> _
    Function Update(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Application As String, ByVal ApplicationID As String, ByVal SaveChanges As String) As ActionResult
        ' The Cancel check runs before logging and before the access check, so cancelling needs no
        ' rights and changes nothing.
        If SaveChanges = Cancel Then
            Return RedirectToRoute("Applications", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
        Else
            logger.Info("Request to update Application at sequence position ""{0}"" from list of Applications for Identity {1} ({2}) to value ""{3}"".", Sequence, IdentityType, IdentityID, Application)

            If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Applications, AccessService.AccessLevel.Write) Then
                ' Only ApplicationID is passed to the store; Application is used just for logging.
                ' An empty ID skips the edit and falls through to the redirect at the end.
                If Not String.IsNullOrEmpty(ApplicationID) Then
                    Try
                        Context.Edit(IdentityType, IdentityID, Sequence, ApplicationID)
                        Return RedirectToRoute("Applications", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
                    Catch ex As Exception
                        ' The failure is logged and the original exception is rethrown to the
                        ' caller.
                        logger.Error("Failed to update Application at sequence position ""{0}"" for Identity {1} ({2}): {3}", Sequence, IdentityType, IdentityID, ex.Message)
                        Throw
                    End Try
                End If
            Else
                Return RedirectToAction("NoAccess", "Home")
            End If
        End If

        Return RedirectToRoute("Applications", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})

    End Function

    <HttpPost()> _
    Function UpdateSequence(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Applications As FormCollection, ByVal EditSequence As String, ByVal NewApplication As String) As ActionResult

        ' This coarse check, the same as in Index, lets through any user with some non-denied
        ' right; Create is checked inside Create, and Write is checked again before an order is
        ' saved.
        Dim identityAccess = access.GetAccessLevelSet(User, IdentityType, IdentityID)
        If identityAccess.Applications = AccessService.AccessLevel.None OrElse (identityAccess.Applications And AccessService.AccessLevel.Deny) <> 0 Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        ' A non-empty NewApplication wins over reordering. The entry is added and any reorder
        ' posted with it is not saved. Only the localized Cancel caption suppresses the add.
        If Not String.IsNullOrEmpty(NewApplication) AndAlso EditSequence <> Cancel Then
            Return Create(IdentityType, IdentityID, NewApplication)
        End If

        ' Only a button value equal to the localized Save caption saves an order; any other value
        ' just shows the list again.
        If EditSequence = Save Then
            If (identityAccess.Applications And AccessService.AccessLevel.Write) <> 0 Then
                Dim applicationList As New List(Of Settings_ApplicationModel)

                ' Every posted key whose name contains "Elements" becomes one entry, in posted
                ' order. Sequence is the key's position among all posted keys plus one, so keys
                ' "X", "Elements[0]", "Elements[1]" give the entries 2 and 3.
                For i = 0 To Applications.AllKeys.Count - 1
                    If Applications.Keys(i).Contains("Elements") Then
                        Dim app As New Settings_ApplicationModel
                        app.ID = IdentityID
                        ' Type keeps only the first character of IdentityType, so "Role" becomes
                        ' "R".
                        app.Type = Left(IdentityType, 1)
                        app.Sequence = i + 1
                        app.Value = Applications.Item(i)
                        applicationList.Add(app)
                    End If
                Next

                Try
                    ' The whole rebuilt list is passed in one call; a validation RulesException is
                    ' logged before being rethrown.
                    Context.EditSequence(IdentityType, IdentityID, applicationList)
                Catch valEx As xVal.ServerSide.RulesException
                    logger.Error("Failed to save Application order for Identity {0} ({1}): {2}", IdentityType, IdentityID, valEx.Message)
                    Throw
                Catch ex2 As Exception
                    Throw ex2
                End Try
            Else
                logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home")
            End If
        End If

        Return RedirectToRoute("Applications", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})

    End Function

    ' POST: /Applications/Delete/<IdentityType>/<IdentityID>/<Sequence>
    <HttpPost()> _
    Function Delete(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As ActionResult
        logger.Info("Request to delete Application at sequence position ""{0}"" from list of Applications for Identity {1} ({2}).", Sequence, IdentityType, IdentityID)

        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Applications, AccessService.AccessLevel.Delete) Then
            ' Needs the Delete right; the entry is removed by its sequence position.
            Context.Delete(IdentityType, IdentityID, Sequence)
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
        Return RedirectToRoute("Applications", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})

    End Function

    ''' <summary>
    ''' Fills the ViewBag that the search views read, carrying the identity, sequence and
    ''' application names through to the selection actions.
    ''' </summary>
    Function Search(Optional ByVal IdentityID As Integer = 0, Optional ByVal IdentityType As String = "", Optional ByVal Sequence As Integer = 0, Optional ByVal searchstring As String = "", Optional ByVal OldApplication As String = "", Optional ByVal NewApplication As String = "") As ActionResult
        'Get a list of all available site
        ViewBag.Searchstring = searchstring
        ViewBag.IdentityID = IdentityID
        ViewBag.IdentityType = IdentityType
        ViewBag.OldApplication = OldApplication
        ViewBag.NewApplication = NewApplication

        ' Only sites whose ProviderVersion starts with "5" are offered, ordered by site code.
        Dim SCCMSites = (From s In SCCMSiteContext.GetSCCMSites()
                         Where s.ProviderVersion.StartsWith("5")
                         Order By s.SiteCode).ToList
        Dim mdtSite As New Areas.Admin.SCCMSiteDetailsModel
        ' A synthetic entry with code "MDT" is inserted at index 0 so it is listed first; _Search
        ' treats that code as the local application catalogue rather than a real site.
        mdtSite.SiteCode = "MDT"
        mdtSite.SiteName = "MDT Applications"
        SCCMSites.Insert(0, mdtSite)

        ViewBag.SCCMSites = SCCMSites

        ' Needed for adding element
        ViewBag.Sequence = Sequence

        ' With an identity given and no application being replaced, the multi-select "Search" view
        ' is used for adding; otherwise "SearchSingle" picks one application to replace an entry.
        If IdentityID > 0 AndAlso String.IsNullOrEmpty(OldApplication) Then
            Return PartialView("Search")
        Else
            Return PartialView("SearchSingle")
        End If

    End Function

    <GridAction()> _
    Function _Search(Optional ByVal SiteCode As String = "", Optional ByVal searchstring As String = "") As ActionResult
        Dim appservice As New ApplicationService

        ViewBag.Searchstring = searchstring

        ' "MDT" searches the local store; any other code looks up the site and queries its
        ' database with the stored connection details and application collection ID. Both paths
        ' wrap the results in a GridModel for the grid.
        If SiteCode = "MDT" Then
            Dim applications = Context.Search(searchstring)

            Return View(New GridModel(Of ApplicationListModel)(applications))
        Else
            Dim SCCMSite = SCCMSiteContext.GetSCCMSite(SiteCode)

            If Not SCCMSite Is Nothing Then
                Dim applications = appservice.Search(SCCMSite.DBServer, SCCMSite.DBName, SCCMSite.DBIntegratedSecurity, SCCMSite.DBUsername, SCCMSite.DBPassword, SCCMSite.ApplicationCollectionID, searchstring)

                Return View(New GridModel(Of ApplicationListModel)(applications))
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Each checked name is added in list order through Context.Add, and a null list adds nothing.
    ''' The result is JSON carrying the list URL for client script to navigate to, with area set to
    ''' "" so the link leaves any area the search ran in.
    ''' </summary>
    Function _SelectApplications(ByVal IdentityID As Integer, ByVal IdentityType As String, NewPackage As String, checkedApplications As List(Of String)) As ActionResult
        Dim app As String

        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Applications, AccessService.AccessLevel.Create) Then
            If checkedApplications IsNot Nothing Then
                For Each app In checkedApplications
                    Context.Add(IdentityType, IdentityID, app)
                Next
            End If
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
        Return Json(New With {.redirect = Url.Action("Index", New With {.IdentityID = IdentityID, .IdentityType = IdentityType, .area = ""})})

    End Function

    ''' <summary>
    ''' Needs Write because choosing a single application replaces an existing entry. ID and
    ''' ApplicationName go to Edit as NewApplicationID and NewApplication, which shows them in the
    ''' form before anything is saved.
    ''' </summary>
    Function _SelectApplication(ByVal ID As String, Optional ByVal IdentityID As Integer = 0, Optional ByVal IdentityType As String = "", Optional ByVal Sequence As Integer = 0, Optional ByVal ApplicationName As String = "", Optional ByVal OldApplication As String = "") As ActionResult
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Applications, AccessService.AccessLevel.Write) Then
            Return RedirectToAction("Edit", New With {.IdentityID = IdentityID, .IdentityType = IdentityType, .area = "", .Sequence = Sequence, .NewApplicationID = ID, .NewApplication = ApplicationName})
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

    End Function

End Class
