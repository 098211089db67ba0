' Reports whether the route being rendered matches a given action and controller.
Imports System.Web.Mvc
Imports System.Runtime.CompilerServices

Public Module IsCurrentActionHelper
    <System.Runtime.CompilerServices.Extension()> _
    Public Function IsCurrentAction(ByVal helper As HtmlHelper, ByVal actionName As String, ByVal controllerName As String) As Boolean
        ' The route's "controller" value is compared with controllerName and its "action" value
        ' with actionName, both ignoring case under the current culture.
        Dim currentAction As String = helper.ViewContext.RouteData.Values("controller")
        Dim currentController As String = helper.ViewContext.RouteData.Values("action")

        If currentAction.Equals(controllerName, StringComparison.CurrentCultureIgnoreCase) _
          And currentController.Equals(actionName, StringComparison.CurrentCultureIgnoreCase) Then
            Return True
        End If
        Return False
    End Function
End Module
