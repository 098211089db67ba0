' Finds an identity of one of four types by its ID and passes its type, ID and name to the
' Overview view through ViewData. Index only returns its view.
Imports System.Web.Mvc

<Authorize>
Public Class IdentityController
    Inherits System.Web.Mvc.Controller

    Function Index() As ActionResult
        Return View()
    End Function

    ''' <summary>Returns the overview for a given Identity.</summary>
    Function Overview(ByVal IdentityType As String, ByVal IdentityID As Integer) As ActionResult

        Dim Identity As IIdentity = Nothing
        ' IdentityType must match one of the four listed strings. Each branch creates a fresh
        ' service just for this lookup.
        Select Case IdentityType
            Case "Computer"
                Identity = New ComputerService().GetComputer(IdentityID)
            Case "Location"
                Identity = New LocationService().GetLocation(IdentityID)
            Case "MakeModel"
                Identity = New MakeModelService().GetMakeModel(IdentityID)
            Case "Role"
                Identity = New RoleService().GetRole(IdentityID)
        End Select

        ViewData("IdentityType") = IdentityType
        ViewData("IdentityID") = IdentityID
        ViewData("IdentityName") = Identity.Name

        Return View()
    End Function

End Class
