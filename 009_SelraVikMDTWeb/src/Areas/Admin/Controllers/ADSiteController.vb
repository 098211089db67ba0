Imports System.Web
Imports System.Web.Mvc
Imports SelraVik.MDT.Services
Imports SelraVik.MDT.Model
Imports NLog
Imports Telerik.Web.Mvc

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Every action here needs an authenticated user because of this attribute. Each action also
    ''' checks admin rights through AccessService before it touches any data, and sends non-admins
    ''' to the NoAccess action of the Home controller in the root area.
    ''' </summary>
    <Authorize()>
    Public Class ADSiteController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' One NLog logger is created for each controller instance and named after the class, so
        ''' every action in this controller logs under that one name.
        ''' </summary>
        Private _logger As Logger = LogManager.GetCurrentClassLogger()
        ''' <summary>
        ''' This service reads and writes AD site records. Every grid action ends by asking it for
        ''' the full site list.
        ''' </summary>
        Private context As ADSiteService
        Private access As AccessService

        ''' <summary>
        ''' This parameterless constructor is the one the default MVC controller factory uses; it
        ''' creates its own service instances.
        ''' </summary>
        Sub New()
            MyBase.new()

            context = New ADSiteService
            access = New AccessService
        End Sub

        ''' <summary>
        ''' Callers can pass in both services, for example substitutes in tests, instead of letting
        ''' the constructor create them.
        ''' </summary>
        Sub New(ByVal ADSiteService As ADSiteService, ByVal AccessService As AccessService)
            MyBase.new()

            context = ADSiteService
            access = AccessService
        End Sub

        ''' <summary>
        ''' This returns only the page shell; the grid fetches its rows afterwards from _Index.
        ''' </summary>
        Function Index() As ActionResult
            _logger.Info("Request to show list of AD Sites")

            If access.UserIsAdmin(User) = True Then
                Return View()
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

        ''' <summary>
        ''' GridAction lets the Telerik grid take the GridModel built here as its data response
        ''' instead of a rendered view.
        ''' </summary>
        <GridAction()> _
        Function _Index() As ActionResult
            If access.UserIsAdmin(User) = True Then
                Dim sites As IQueryable(Of ADSiteDetailsModel)

                ' An empty string is passed as the filter argument, the same value every action in
                ' this controller passes.
                sites = context.GetADSites("")

                Return View(New GridModel(Of ADSiteDetailsModel)(sites))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

        ''' <summary>
        ''' The model is saved only when binding validation passed. Either way the current list goes
        ''' back to the grid, so any validation or rule errors return in ModelState alongside the
        ''' rows.
        ''' </summary>
        <AcceptVerbs(HttpVerbs.Post)> _
        <GridAction()> _
        Function _Create(ByVal ADSite As ADSiteDetailsModel) As ActionResult
            _logger.Info("Request to create new AD Site.")

            If access.UserIsAdmin(User) = True Then
                Dim sites As IQueryable(Of ADSiteDetailsModel)

                ' This logs before validation, so the submitted values are recorded even when the
                ' submission is rejected.
                _logger.Debug("Supplied AD Site Details: SiteName={0}, Description={1}", ADSite.SiteName, ADSite.Description)

                If ModelState.IsValid Then
                    Try
                        _logger.Debug("Form validation successful. Adding object to database.")
                        ' The object returned by the service replaces the bound one, so the next
                        ' log line reports the site as the service returned it.
                        ADSite = context.AddADSite(ADSite)

                        _logger.Debug("Created new AD Site {0}.", ADSite.SiteName)

                        _logger.Debug("Returning updated list of AD Sites.")
                    Catch e As xVal.ServerSide.RulesException
                        _logger.Debug("RulesException from Database ({0}).", e.Message)
                        e.AddModelStateErrors(Me.ModelState, Nothing)
                    Catch ex As Exception
                        _logger.Warn("Unhandled exception. See ELMAH for details.")
                        Throw
                    End Try
                End If

                ' The list is reloaded after the save attempt, so a successful insert shows up in
                ' the returned rows.
                sites = context.GetADSites("")

                Return View(New GridModel(Of ADSiteDetailsModel)(sites))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' This follows the same flow as _Create, but calls UpdateADSite and keeps rule errors in
        ''' ModelState for the grid.
        ''' </summary>
        <AcceptVerbs(HttpVerbs.Post)> _
        <GridAction()> _
        Function _Update(ByVal ADSite As ADSiteDetailsModel) As ActionResult
            ' This logs before the admin check, so the site name is recorded even for refused
            ' users.
            _logger.Info("Request to AD Site {0}.", ADSite.SiteName)

            If access.UserIsAdmin(User) = True Then
                Dim sites As IQueryable(Of ADSiteDetailsModel)

                If ModelState.IsValid Then
                    Try
                        _logger.Debug("Form validation successful. Updating object in database.")
                        ADSite = context.UpdateADSite(ADSite)

                        _logger.Debug("Updated AD Site {0}.", ADSite.SiteName)

                        _logger.Debug("Returning list of computers with updated values.")
                    Catch e As xVal.ServerSide.RulesException
                        _logger.Debug("RulesException from Database ({0}).", e.Message)
                        e.AddModelStateErrors(Me.ModelState, Nothing)
                    Catch ex As Exception
                        _logger.Warn("Unhandled exception. See ELMAH for details.")
                        Throw
                    End Try
                End If

                sites = context.GetADSites("")

                Return View(New GridModel(Of ADSiteDetailsModel)(sites))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' Deletion has no validation or exception handling here, so any error from DeleteADSite
        ''' propagates out of the action.
        ''' </summary>
        <AcceptVerbs(HttpVerbs.Post)> _
<GridAction()> _
        Function _Delete(ByVal ID As String) As ActionResult
            _logger.Info("Request to Delete AD Site {0}.", ID)

            If access.UserIsAdmin(User) = True Then
                _logger.Debug("Deleting AD Site.")
                context.DeleteADSite(ID)
                _logger.Debug("Deleted AD Site from database.")

                Dim sites As IQueryable(Of ADSiteDetailsModel)

                ' The list is read after the delete, so the removed row is already absent from the
                ' grid data.
                sites = context.GetADSites("")

                Return View(New GridModel(Of ADSiteDetailsModel)(sites))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

    End Class
End Namespace
