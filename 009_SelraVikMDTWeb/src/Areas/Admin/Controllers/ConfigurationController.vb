Imports System.Web.Mvc

Namespace Areas.Admin.Controllers
    Public Class ConfigurationController
        Inherits Controller

        Function Index() As ActionResult

            Dim strPath As String
            Dim strBaseDirectory As String = AppDomain.CurrentDomain.BaseDirectory
            strPath = strBaseDirectory & "Shared\Views\Title.ascx"

            ' Renders the action's default view without passing a model or any view data.
            Return View()
        End Function

    End Class

End Namespace
