Imports SelraVik.MDT.Services
Imports NLog
Imports System.Web.Mvc

Namespace Areas.Admin.Controllers
    ''' <summary>The error log (ELMAH's page): Admin/Elmah, one error at Admin/Elmah/detail?id=.</summary>
    <Authorize()>
    Public Class ElmahController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Only used to log refused requests; allowed ones write nothing here.
        ''' </summary>
        Private _logger As Logger = LogManager.GetCurrentClassLogger()
        Private Access As New AccessService

        ''' <summary>
        ''' type is the route's optional segment: empty for the log itself, or e.g. detail for one
        ''' error. ElmahResult serves the matching page.
        ''' </summary>
        Function Index(ByVal type As String) As ActionResult
            If Access.UserIsAdmin(User) = True Then
                Return New ElmahResult(type)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

    End Class
End Namespace
