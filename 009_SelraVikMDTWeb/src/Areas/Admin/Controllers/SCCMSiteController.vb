Imports System.Web.Mvc
Imports NLog
Imports Telerik.Web.Mvc

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' The SCCM sites MDTHub.discoverEnvironment stores: listed, their database settings changed, deleted.
    ''' </summary>
    <Authorize()>
    Public Class SCCMSiteController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Unlike the other admin controllers, this one logs only updates and deletes, not lists or
        ''' refused requests.
        ''' </summary>
        Private _logger As Logger = LogManager.GetCurrentClassLogger()
        Private context As New SCCMSiteService
        Private access As New AccessService

        ''' <summary>
        ''' Renders only the page; the grid fetches its rows from _Index in a separate request.
        ''' </summary>
        Function Index() As ActionResult
            If access.UserIsAdmin(User) = True Then
                Return View()
            Else
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' GridAction lets the Telerik grid take the GridModel as its data. The update and delete
        ''' actions answer in the same shape.
        ''' </summary>
        <GridAction()> _
        Function _Index() As ActionResult
            If access.UserIsAdmin(User) = True Then
                Return View(New GridModel(Of SCCMSiteDetailsModel)(context.GetSCCMSites))
            Else
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <AcceptVerbs(HttpVerbs.Post)> _
        <GridAction()> _
        Function _Update(ByVal SCCMSite As SCCMSiteDetailsModel) As ActionResult
            If access.UserIsAdmin(User) = True Then
                _logger.Info("Request to update SCCM site {0}.", SCCMSite.SiteCode)
                ' The full site list is sent back after the update, so the grid redraws from what
                ' was stored.
                context.UpdateSCCMSite(SCCMSite)
                Return View(New GridModel(Of SCCMSiteDetailsModel)(context.GetSCCMSites))
            Else
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <AcceptVerbs(HttpVerbs.Post)> _
        <GridAction()> _
        Function _Delete(ByVal ID As String) As ActionResult
            If access.UserIsAdmin(User) = True Then
                _logger.Info("Request to delete SCCM site {0}.", ID)
                ' Same as _Update: the refreshed list follows the delete, so the removed row
                ' disappears from the grid.
                context.DeleteSCCMSite(ID)
                Return View(New GridModel(Of SCCMSiteDetailsModel)(context.GetSCCMSites))
            Else
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function
    End Class
End Namespace
