Imports System.Web.Mvc
Imports SelraVik.AD
Imports NLog
Imports Telerik.Web.Mvc
Imports Telerik.Web.Mvc.UI

Public Class ADController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' ADService instance created once per controller in the constructor; _GetOUs sends every OU
    ''' lookup through it.
    ''' </summary>
    Dim Context As ADService

    Private logger As Logger = LogManager.GetCurrentClassLogger()


    Public Sub New()
        Context = New ADService
    End Sub


    ' GET: /AD/
    Function Index() As ActionResult
        Return View()
    End Function

    ' GET: /AD/GetOUs
    Function GetOUs(path As String, Optional Levels As Integer = 0) As ActionResult
        Dim OUs As New List(Of OU)
        ' The GET action always hands the partial view an empty list, so no OU data comes from
        ' this request.
        Return PartialView(OUs)
    End Function

    ' POST: /AD/GetOUs
    <HttpPost()>
    Function _GetOUs(path As String, ByVal node As TreeViewItem, Optional Levels As Integer = 0) As ActionResult
        Dim searchPath As String = ""

        ' A posted tree node's Value wins over the path argument; if both are null or empty,
        ' searchPath stays "" and that empty string is passed to GetOUs.
        If Not IsNothing(node) AndAlso (Not String.IsNullOrEmpty(node.Value)) Then
            searchPath = node.Value
        ElseIf Not String.IsNullOrEmpty(path) Then
            searchPath = path
        End If

        Dim OUs As List(Of OU) = Context.GetOUs(searchPath, Levels)

        Dim treeviewItems As New List(Of TreeViewItemModel)

        For Each orgUnit In OUs
            Dim treeviewItem As New TreeViewItemModel
            treeviewItem.Text = orgUnit.Name

            ' Everything up to and including the first "/" is dropped, e.g. "srv/OU=Sales,DC=corp"
            ' becomes "OU=Sales,DC=corp"; paths without a slash are used whole.
            If orgUnit.Path.Contains("/") Then
                treeviewItem.Value = orgUnit.Path.Substring(orgUnit.Path.IndexOf("/") + 1)
            Else
                treeviewItem.Value = orgUnit.Path
            End If
            ' Each node is marked load-on-demand, and the Value set above is the value a posted
            ' node carries into node.Value.
            treeviewItem.LoadOnDemand = True

            treeviewItems.Add(treeviewItem)
        Next

        Dim jsonResult As New JsonResult
        jsonResult.Data = treeviewItems

        Return jsonResult

    End Function

End Class
