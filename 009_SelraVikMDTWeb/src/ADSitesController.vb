' Serves the per-identity list of Active Directory site entries as partial views, and handles the
' form posts that add, rename or delete entries. Every action first checks the signed-in user's
' Gateways rights for the identity through AccessService. It then reads or writes through
' Settings_ADSiteService and redirects to the "ADSites" route, so the list is rebuilt after each
' change. A second service feeds _GetSites, which returns candidate site names as JSON for the
' pickers in the views.
Imports SelraVik.MDT.Web.Model
Imports SelraVik.MDT.Web.Areas.Admin
Imports System.Web.Mvc
Imports NLog
Imports SelraVik.MDT.Web.MyRes

<Authorize()> _
Public Class ADSitesController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Context holds the entries stored for an identity; ADSitesContext is used only by _GetSites
    ''' to look up site names a user may pick from.
    ''' </summary>
    Private Context As Settings_ADSiteService
    Private ADSitesContext As Areas.Admin.ADSiteService

    Private access As AccessService
    Private logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Each controller instance builds its own services, so no service state is shared between
    ''' instances.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Context = New Settings_ADSiteService()
        ADSitesContext = New Areas.Admin.ADSiteService()
        access = New AccessService()

    End Sub

    Function Index(ByVal IdentityType As String, ByVal IdentityID As Integer) As ActionResult

        logger.Info("Request to show list of ADSites for Identity {0} ({1}).", IdentityType, IdentityID)

        ' The whole access set is fetched once so the same flags can both gate the view and set
        ' the Add, Modify and Delete switches below.
        Dim accessLevel As AccessLevelSet = access.GetAccessLevelSet(User, IdentityType, IdentityID)

        ' Access is refused when there are no Gateways rights at all, or when the Deny bit is set
        ' alongside other rights.
        If ((accessLevel.Gateways = AccessService.AccessLevel.None) OrElse ((accessLevel.Gateways And AccessService.AccessLevel.Deny) > 0)) Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Dim model As New Settings_ADSiteListModel

        model.IdentityType = IdentityType
        model.IdentityID = IdentityID
        model.ElementType = "ADSites"
        model.ADSites = Context.GetList(IdentityID).ToList

        ' Each switch tests one bit of the flag set; for example, rights holding Create and Write
        ' but not Delete give Add and Modify true and Delete false, which the view can use to show
        ' or hide its buttons.
        model.Add = ((accessLevel.Gateways And AccessService.AccessLevel.Create) <> 0)
        model.Modify = ((accessLevel.Gateways And AccessService.AccessLevel.Write) <> 0)
        model.Delete = ((accessLevel.Gateways And AccessService.AccessLevel.Delete) <> 0)

        Return PartialView(model)

    End Function

    ''' <summary>
    ''' The text argument is handed to the site lookup as a filter and defaults to empty when the
    ''' request leaves it out.
    ''' </summary>
    Public Function _GetSites(Optional ByVal text As String = "") As ActionResult
        Dim _sites = ADSitesContext.GetADSites(text)
        Dim result As New JsonResult
        ' SiteName serves as both value and display text, so the selected value posted back is the
        ' site name itself.
        result.Data = New SelectList(_sites.ToList(), "SiteName", "SiteName")
        Return result
    End Function

    Function Show(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal ADSite As String) As ActionResult

        logger.Info("Request to show ADSite entry ""{0}"" for Identity {1} ({2}).", ADSite, IdentityType, IdentityID)

        ' Reading one entry needs only the Read bit, which HasAccess checks for the Gateways
        ' configuration.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Gateways, AccessService.AccessLevel.Read) Then

            Dim Model As Settings_ADSiteModel = Context.Get(IdentityID, ADSite)

            Return PartialView(Model)

        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

    End Function

    Function [New]() As ActionResult

    End Function

    <HttpPost()> _
    Function Create(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal NewADSite As String) As ActionResult

        logger.Info("Request to add new Gateway ""{0}"" to list of Gateways for Identity {1} ({2}).", NewADSite, IdentityType, IdentityID)

        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Gateways, AccessService.AccessLevel.Create) Then

            ' An empty name is ignored without error, and the user still returns to the list.
            If (NewADSite <> "") Then
                Context.Add(IdentityID, NewADSite)
            End If

            ' The route values rebuild the list for the same identity.
            Return RedirectToRoute("ADSites", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

    End Function

    Function Edit(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal ADSite As String) As ActionResult

        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Gateways, AccessService.AccessLevel.Write) Then
            Dim _ADSite As Settings_ADSiteModel = Context.Get(IdentityID, ADSite)
            Dim model As New Settings_ADSiteFormModel

            model.ID = _ADSite.ID
            ' OldADSite keeps the original name so Update can find the stored entry even after
            ' ADSite is changed in the form.
            model.OldADSite = _ADSite.ADSite
            model.ADSite = _ADSite.ADSite

            Return PartialView(model)
        Else
            Return RedirectToAction("NoAccess", "Home")
        End If

    End Function

    <HttpPost()> _
    Function Update(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal ADSites As FormCollection, ByVal SaveChanges As String) As ActionResult

        ' A Cancel press skips the access check and every change, and goes straight to the final
        ' redirect.
        If SaveChanges <> MDTResources.Cancel Then
            Dim elem As String = ADSites.Get("OldADSite")
            ' Missing form fields are treated as empty strings, so the comparisons below never see
            ' Nothing.
            Dim _oldADSite As String = If(elem Is Nothing, "", elem)
            elem = ADSites.Get("NewADSite-input")
            Dim _newADSite As String = If(elem Is Nothing, "", elem)

            logger.Info("Request to update ADSite ""{0}"" from list of ADSites for Identity {1} ({2}) to value ""{3}"".", _oldADSite, IdentityType, IdentityID, _newADSite)

            If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Gateways, AccessService.AccessLevel.Write) Then

                ' An empty new name makes no change and falls through to the redirect at the end.
                If (_newADSite <> "") Then

                    Try
                        Context.Edit(IdentityID, _oldADSite, _newADSite)
                        Return RedirectToRoute("ADSites", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
                    Catch ex As Exception
                    End Try
                End If
            Else
                Return RedirectToAction("NoAccess", "Home")
            End If
        End If

        Return RedirectToRoute("ADSites", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})

    End Function

    <HttpPost()> _
    Public Function UpdateSequence(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal ADSites As FormCollection, ByVal EditSequence As String, ByVal NewADSite As String) As ActionResult

        Dim accessLevel As AccessLevelSet = access.GetAccessLevelSet(User, IdentityType, IdentityID)

        If ((accessLevel.Gateways <> AccessService.AccessLevel.None) AndAlso ((accessLevel.Gateways And AccessService.AccessLevel.Deny) = 0)) Then
            ' A filled "NewADSite-input" field with any button other than Cancel is handled as an
            ' add, and Create checks the Create right on its own.
            If (ADSites.Get("NewADSite-input") <> "") AndAlso (EditSequence <> MDTResources.Cancel) Then
                Return Create(IdentityType, IdentityID, ADSites.Get("NewADSite-input"))
            End If

            ' A Save press by a user without the Write bit is sent to the NoAccess page.
            If (EditSequence = MDTResources.Save) Then

                If ((accessLevel.Gateways And AccessService.AccessLevel.Write) <> 0) Then

                Else
                    logger.Warn("User has no permission to execute requested action")
                    Return RedirectToAction("NoAccess", "Home")
                End If
            End If
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Return RedirectToRoute("ADSites", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
    End Function

    <HttpPost()> _
    Function Delete(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal ADSite As String) As ActionResult

        logger.Info("Request to delete ADSite ""{0}"" from list of ADSites for Identity {1} ({2}).", ADSite, IdentityType, IdentityID)

        ' Deleting needs the Delete bit; on success the list is shown again through the redirect
        ' at the end.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Gateways, AccessService.AccessLevel.Delete) Then
            Context.Delete(IdentityID, ADSite)
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Return RedirectToRoute("ADSites", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})

    End Function

End Class
