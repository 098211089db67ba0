Imports System.Web.Mvc
Imports System.Web.Mvc.Ajax
Imports System.Web.Helpers
Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Logic
Imports Telerik.Web.Mvc
Imports System.Web
Imports System.Web.Routing
Imports NLog
Imports elmah


Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Every action repeats an admin check through AccessService on top of the Authorize attribute.
    ''' Non-admins are redirected to the NoAccess action of the Home controller.
    ''' </summary>
    <Authorize()>
    Public Class GroupController
        Inherits Controller

        Private Context As GroupService = New GroupService()
        Private access As AccessService = New AccessService
        Private logger As Logger = LogManager.GetCurrentClassLogger()

        '
        ' GET: /Group/
        Function Index() As ActionResult

            logger.Info("Request to show list of Groups")
            If (access.UserIsAdmin(User)) Then
                ' An empty search string is passed here, which is the same default that _Index and
                ' List use when no SearchString is given.
                Dim objGroups = Context.GetGroups("")
                Return View(objGroups)
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function
        
        ''' <summary>
        ''' This action serves the Telerik grid's data requests. It filters groups by SearchString
        ''' and wraps them in a GridModel of GroupListModel. Its NoAccess redirect, like the one in
        ''' List, sends no returnUrl.
        ''' </summary>
        <GridAction()>
        Function _Index(Optional ByVal SearchString As String = "") As ActionResult

            If (access.UserIsAdmin(User)) Then
                Dim objGroups = Context.GetGroups(SearchString)
                Return View(New GridModel(Of GroupListModel)(objGroups))
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
        End Function 

        ''' <summary>
        ''' Returns the filtered groups to the default List view without wrapping them in a grid
        ''' model.
        ''' </summary>
        Function List(Optional ByVal SearchString As String = "") As ActionResult

            If (access.UserIsAdmin(User)) Then
                Dim objGroups = Context.GetGroups(SearchString)
                Return View(objGroups)
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
        End Function

        ''' <summary>
        ''' An ID of zero or less skips the service call. The admin is still sent back to Index.
        ''' </summary>
        <HttpPost()>
        Function Delete(ByVal ID As Integer) As ActionResult

            logger.Info("Request to Delete Group ID {0}.", ID)
            If (access.UserIsAdmin(User)) Then
                If (ID > 0) Then
                    Context.DeleteGroup(ID)
                End If

                Return RedirectToAction("Index")
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' The group ID is checked but CategoryID is not. The method does not redirect; it returns
        ''' the result of Edit(ID) straight away, so the Edit view is rendered as the response to
        ''' this POST. If ID is zero or less, Edit itself redirects to Index.
        ''' </summary>
        <HttpPost()>
        Function RemoveCategory(ByVal ID As Integer, ByVal CategoryID As Integer) As ActionResult

            logger.Info("Requested to Delete Category ID {0} from Group ID {1}", CategoryID, ID)
            If (access.UserIsAdmin(User)) Then
                If (ID > 0) Then
                    Context.RemoveCategory(ID, CategoryID)
                End If

                Return Edit(ID)
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' Gives the Create view an empty Group for the form to bind to.
        ''' </summary>
        Function [New]() As ActionResult

            logger.Info("Request to get view to create new Group.")
            If (access.UserIsAdmin(User)) Then
                Dim objNewGroup As New Group
                Return View("Create", objNewGroup)
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' Cancel, compared with the localized caption, goes back to Index. On a valid model the
        ''' group is stored and the admin is redirected to the new group's Edit page. A
        ''' RulesException puts its errors into ModelState and falls through to show the form again.
        ''' Any other exception is logged and rethrown.
        ''' </summary>
        Function Create(ByVal [Group] As Group, ByVal SaveChanges As String) As ActionResult

            logger.Info("Request to create new Group.")
            If (access.UserIsAdmin(User)) Then

                If (SaveChanges <> MyRes.MDTResources.Cancel) Then

                    logger.Debug("Supplied Group Details: Name={0}, Description={1}.", [Group].Name, [Group].Description)

                    If (ModelState.IsValid) Then
                        Try

                            logger.Debug("Form validation successful. Adding object to database.")

                            ' The service's returned Group replaces the bound one, and it carries
                            ' the ID used in the redirect below.
                            [Group] = Context.Add([Group].Name, [Group].Description)

                            logger.Debug("Created new Group with ID {0}.", [Group].ID)
                            logger.Debug("Redirecting to Group Overview.")

                            Return RedirectToAction("Edit", New With {.id = [Group].ID})

                        Catch e As xVal.ServerSide.RulesException

                            logger.Debug("RulesException from Database ({0}).", e.Message)
                            e.AddModelStateErrors(ModelState, Nothing)

                        Catch e As Exception

                            logger.Warn("Unhandled exception. See ELMAH for details.")
                            Throw

                        End Try
                    End If

                    logger.Debug("Error in supplied computer object. Returning view to correct errors.")

                    Return View([Group])
                Else

                    Return RedirectToAction("Index")

                End If
            Else

                logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})

            End If
        End Function

        ''' <summary>
        ''' The "Saved" flag set in TempData by Update is copied into ViewData, so the confirmation
        ''' shows only on the first load after a save. An ID of zero or less goes back to Index.
        ''' </summary>
        Function Edit(ByVal ID As Integer) As ActionResult

            logger.Info("Request to Edit Group ID {0}.", ID)
            If (access.UserIsAdmin(User)) Then
                If (ID > 0) Then
                    ViewData("Saved") = TempData("Saved")
                    Return View("Edit", Context.GetGroup(ID))
                End If
                logger.Debug("No valid ID Supplied. Returning to Index")
                Return RedirectToAction("Index")

            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' Name and description are saved first, then the category order, then an optional new
        ''' category. NewCategoryID is nullable so that an empty form field binds to Nothing and
        ''' does not cause a binding error.
        ''' </summary>
        <HttpPost()>
        Function Update(ByVal ID As Integer, ByVal Name As String, ByVal Description As String, ByVal AllElements As FormCollection, ByVal SaveChanges As String, ByVal NewCategoryID As Integer?) As ActionResult

            logger.Info("Request to update Group ID {0} with name {1} and description {2}.", ID, Name, Description)
            If (access.UserIsAdmin(User)) Then
                If (SaveChanges <> MyRes.MDTResources.Cancel) Then

                    Context.UpdateGroup(ID, Name, Description)

                    Dim Element, Value As String
                    Dim i As Integer = 0

                    ' Form keys that contain "Category_" are numbered 1, 2, 3 in the order they
                    ' were posted, and each key's value is stored with that position. With the
                    ' keys Category_x, Name, Category_y, the value of Category_x gets 1 and the
                    ' value of Category_y gets 2.
                    For Each Element In AllElements.AllKeys
                        If (Element.Contains("Category_")) Then
                            i += 1
                            Value = Element
                            Context.UpdateCategorySequence(ID, AllElements(Element), i)
                        End If
                    Next

                    ' A category is added only when a value greater than zero was posted. Both
                    ' Nothing and 0 mean no new category.
                    If NewCategoryID.HasValue AndAlso (NewCategoryID > 0) Then
                        Context.AddCategory(ID, CInt(NewCategoryID))
                    End If

                    ' The flag lives in TempData through the redirect to Edit, where it is shown
                    ' once.
                    TempData("Saved") = "True"
                    Return RedirectToAction("Edit", New With {.id = ID})

                Else
                    Return RedirectToAction("Index")
                End If
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function
    End Class

End Namespace
