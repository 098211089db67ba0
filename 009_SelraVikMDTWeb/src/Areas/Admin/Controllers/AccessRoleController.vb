Imports SelraVik.MDT.Services
Imports NLog
Imports System.Web
Imports System.Web.Mvc

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Admin screens for access roles: search list, create, edit and delete. Authorize demands a
    ''' signed-in user, and each action also asks UserIsAdmin, sending anyone else to Home/NoAccess.
    ''' </summary>
    <Authorize()>
    Public Class AccessRoleController
        Inherits System.Web.Mvc.Controller

        Private _logger As Logger = LogManager.GetCurrentClassLogger()
        ''' <summary>
        ''' A new service per controller instance, and MVC builds one controller per request.
        ''' </summary>
        Private Context As New AccessRoleService
        Private Access As New AccessService

        ''' <summary>
        ''' SearchString is empty when not given. It is echoed through ViewBag so the view can show
        ''' the search it was given.
        ''' </summary>
        Function Index(Optional ByVal SearchString As String = "") As ActionResult
            _logger.Info("Request to show list of AccessRoles")

            If Access.UserIsAdmin(User) = True Then
                ViewBag.SearchString = SearchString
                Return View(Context.GetAccessRoles(SearchString))
            Else
                _logger.Warn("User has no permission to execute requested action")
                ' .area = "" leaves the Admin area, so the redirect reaches the root Home
                ' controller rather than an Admin one.
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        Function [New]() As ActionResult
            _logger.Info("Request to get view to create new AccessRole.")

            If Access.UserIsAdmin(User) = True Then
                Return View("Create", New AccessRoleDetailsModel)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <HttpPost()> _
        Function Create(ByVal AccessRole As AccessRoleDetailsModel, ByVal SaveChanges As String) As ActionResult
            _logger.Info("Request to create new AccessRole.")

            If Access.UserIsAdmin(User) = True Then
                ' The form posts the clicked button's caption as SaveChanges. A match with the
                ' localized Cancel text leaves before validation and without saving.
                If SaveChanges = MyRes.MDTResources.Cancel Then Return RedirectToAction("Index")

                If ModelState.IsValid Then
                    ' The role AddAccessRole returns supplies the new ID, so the user lands on the
                    ' member list of the role just created.
                    AccessRole = Context.AddAccessRole(AccessRole)
                    Return RedirectToAction("Index", "AccessRoleMember", New With {.ID = AccessRole.ID})
                End If

                ' Invalid input redisplays the form with the posted values and the ModelState
                ' errors.
                Return View("Create", AccessRole)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        Function Edit(ByVal ID As Integer) As ActionResult
            _logger.Info("Request to Edit AccessRole {0}.", ID)

            If Access.UserIsAdmin(User) = True Then
                Dim model = Context.GetAccessRole(ID)
                ' An ID that finds no role goes back to the list instead of rendering an empty
                ' form.
                If model Is Nothing Then Return RedirectToAction("Index")
                Return View("Edit", model)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <HttpPost()> _
        Function Update(ByVal AccessRole As AccessRoleDetailsModel, ByVal SaveChanges As String) As ActionResult
            _logger.Info("Request to update AccessRole {0}.", AccessRole.ID)

            If Access.UserIsAdmin(User) = True Then
                If SaveChanges = MyRes.MDTResources.Cancel Then Return RedirectToAction("Index")

                If ModelState.IsValid Then
                    ' Unlike Create, a successful save returns to the role list.
                    Context.UpdateAccessRole(AccessRole)
                    Return RedirectToAction("Index")
                End If

                Return View("Edit", AccessRole)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <HttpPost()> _
        Function Delete(ByVal ID As Integer) As ActionResult
            _logger.Info("Request to Delete AccessRole {0}.", ID)

            If Access.UserIsAdmin(User) = True Then
                ' Only reachable by POST. The service call's outcome isn't checked; the list is
                ' shown either way.
                Context.DeleteAccessRole(ID)
                Return RedirectToAction("Index")
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

    End Class
End Namespace
