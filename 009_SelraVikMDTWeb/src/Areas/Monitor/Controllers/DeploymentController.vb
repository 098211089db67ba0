Imports System.Web.Mvc
Imports SelraVik.MDT.Web.Utilities

Namespace Areas.Monitor.Controllers
    ''' <summary>
    ''' Authorize applies to the whole controller, so every action requires an authenticated user.
    ''' </summary>
    <Authorize()>
    Public Class DeploymentController
        Inherits System.Web.Mvc.Controller

        ' GET: /Monitor/Deployment/

        Function Index() As ActionResult
            ' This uses the plain SQL connection string, not the EF one, and ToList loads every
            ' monitoring event before the view renders.
            Return View(New SelraVik.MDT.Monitoring.Model.MonitoringEventRepository(GetMDTDBConnectionString(ConnectionStringType.SQLConnection)).Get().ToList)
        End Function

    End Class
End Namespace
