Imports SelraVik.MDT.Services
Imports NLog
Imports System.Web
Imports System.Web.Mvc

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Admin screens for users: search list, create, edit and delete. Each action checks
    ''' UserIsAdmin and sends everyone else to Home/NoAccess.
    ''' </summary>
    <Authorize()>
    Public Class UserController
        Inherits System.Web.Mvc.Controller

        Private _logger As Logger = LogManager.GetCurrentClassLogger()
        Private Context As New UserService
        Private Access As New AccessService

        ''' <summary>
        ''' An absent search gives an empty SearchString, which goes back to the view through
        ''' ViewBag.
        ''' </summary>
        Function Index(Optional ByVal SearchString As String = "") As ActionResult
            _logger.Info("Request to show list of Users")

            If Access.UserIsAdmin(User) = True Then
                ViewBag.SearchString = SearchString
                Return View(Context.GetUsers(SearchString))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        Function [New]() As ActionResult
            _logger.Info("Request to get view to create new User.")

            If Access.UserIsAdmin(User) = True Then
                Return View("Create", New UserDetailsModel)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <HttpPost()> _
        Function Create(ByVal NewUser As UserDetailsModel, ByVal SaveChanges As String) As ActionResult
            _logger.Info("Request to create new User.")

            If Access.UserIsAdmin(User) = True Then
                ' SaveChanges carries the clicked button's caption. The localized Cancel text
                ' returns to the list before validation runs.
                If SaveChanges = MyRes.MDTResources.Cancel Then Return RedirectToAction("Index")

                If ModelState.IsValid Then
                    ' Unlike AccessRoleController.Create, success goes back to the user list, not
                    ' to a member page.
                    Context.AddUser(NewUser)
                    Return RedirectToAction("Index")
                End If

                ' Invalid input shows the form again with the posted values and validation errors.
                Return View("Create", NewUser)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        Function Edit(ByVal ID As Integer) As ActionResult
            _logger.Info("Request to Edit User {0}.", ID)

            If Access.UserIsAdmin(User) = True Then
                ' GetUser's result goes straight to the view; whatever it gives for an unknown ID
                ' is what the view receives.
                Return View("Edit", Context.GetUser(ID))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <HttpPost()> _
        Function Update(ByVal EditedUser As UserDetailsModel, ByVal SaveChanges As String) As ActionResult
            ' EditedUser.ID is logged before the admin check, so refused requests are logged too.
            _logger.Info("Request to update User {0}.", EditedUser.ID)

            If Access.UserIsAdmin(User) = True Then
                If SaveChanges = MyRes.MDTResources.Cancel Then Return RedirectToAction("Index")

                If ModelState.IsValid Then
                    Context.UpdateUser(EditedUser)
                    Return RedirectToAction("Index")
                End If

                ' A failed validation keeps the user on the edit form with their changes.
                Return View("Edit", EditedUser)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <HttpPost()> _
        Function Delete(ByVal ID As Integer) As ActionResult
            _logger.Info("Request to Delete User {0}.", ID)

            If Access.UserIsAdmin(User) = True Then
                ' Only reachable by POST; the list is shown afterwards regardless of what the
                ' service removed.
                Context.DeleteUser(ID)
                Return RedirectToAction("Index")
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

    End Class
End Namespace
