' Builds URLs for static assets by placing the file name under the matching ~/assets folder and
' resolving it against the application root, so Image("logo.png") yields the application's
' /assets/images/logo.png.
Imports System.Runtime.CompilerServices
Imports System.Web.Mvc

Public Module UrlHelperExtension
    <Extension()> _
    Public Function Image(helper As UrlHelper, fileName As String) As String
        ' The file name is inserted as given, so it may include subfolders.
        Return helper.Content(String.Format("~/assets/images/{0}", fileName))
    End Function

    <Extension()> _
    Public Function Stylesheet(helper As UrlHelper, fileName As String) As String
        Return helper.Content(String.Format("~/assets/stylesheets/{0}", fileName))
    End Function

    <Extension()> _
    Public Function Script(helper As UrlHelper, fileName As String) As String
        Return helper.Content(String.Format("~/assets/scripts/{0}", fileName))
    End Function
End Module
