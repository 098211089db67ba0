' Serves the start page, About, the release history and the two no-access pages that the other
' controllers redirect to when a right is missing. Errors are handled through the HandleError
' attribute.
Imports System.Web.Mvc

<HandleError>
Public Class HomeController
    Inherits System.Web.Mvc.Controller

    Private logger As NLog.Logger

    Public Sub New()
        logger = NLog.LogManager.GetCurrentClassLogger()

    End Sub

    Function Index() As ActionResult

        ' The start page is shown only when both the MDT database server and the database name are
        ' configured. If either is null or empty, the user is sent to the MDTConf page in the
        ' Admin area.
        Dim config = Utilities.GetConfiguration()
        Dim Conf As System.Configuration.Configuration = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration("~")

        Dim section As System.Web.Configuration.CustomErrorsSection

        section = CType(Conf.GetSection("system.web/customErrors"), System.Web.Configuration.CustomErrorsSection)

        'If configuration is not set redirect to MDT Configuration page
        If String.IsNullOrEmpty(config.MDTDBServer) OrElse String.IsNullOrEmpty(config.MDTDBName) Then
            Return RedirectToAction("Index", "MDTConf", New With {.area = "Admin"})
        End If

        Return View()
    End Function

    Function About() As ActionResult
        Return View()
    End Function

    Function NoAccess() As ActionResult
        Return View("NoAccess")
    End Function

    ''' <summary>
    ''' Partial variant of the no-access page, for responses that render into part of a page.
    ''' </summary>
    Function NoAccessPartial() As ActionResult
        Return PartialView("pvNoAccess")
    End Function

    Function ReleaseHistory() As ActionResult
        Return View()
    End Function

End Class
