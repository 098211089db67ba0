Imports System.Web.Mvc

''' <summary>
''' Every action here requires a signed-in user, as in the Computer and Gateways controllers.
''' </summary>
<Authorize>
Public Class IdentityController
    Inherits System.Web.Mvc.Controller

    Function Index() As ActionResult
        Return View()
    End Function

    ''' <summary>Returns the overview for a given Identity.</summary>
    Function Overview(ByVal IdentityType As String, ByVal IdentityID As Integer) As ActionResult

        ViewData("IdentityType") = "Computer"
        ViewData("IdentityID") = IdentityID
        ViewData("IdentityName") = "Test"

        Return View()
    End Function

End Class
