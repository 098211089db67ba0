Imports SelraVik.MDT.Services
Imports NLog
Imports System.Web
Imports System.Web.Mvc

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Admin screens for roles as identities reference them: list, rename, delete, and list or
    ''' delete single references. Each action first asks UserIsAdmin and redirects refusals to
    ''' Home/NoAccess in the root area.
    ''' </summary>
    <Authorize()>
    Public Class RoleController
        Inherits System.Web.Mvc.Controller

        Private _logger As Logger = LogManager.GetCurrentClassLogger()
        Private Context As New RoleService
        Private Access As New AccessService

        Function Index() As ActionResult
            _logger.Info("Request to show list of Roles")

            If Access.UserIsAdmin(User) = True Then
                ' Sorting by Name happens here, after GetRoles returns.
                Return View(Context.GetRoles.OrderBy(Function(r) r.Name))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <HttpPost()> _
        Function Delete(ByVal Role As String) As ActionResult
            _logger.Info("Request to Delete Role {0}.", Role)

            If Access.UserIsAdmin(User) = True Then
                ' VB's = counts Nothing as "", so a blank or missing role name skips the delete
                ' but still returns to Index.
                If Not Role = "" Then
                    Context.DeleteRole(Role)
                End If

                Return RedirectToAction("Index")
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <HttpPost()> _
        Function DeleteReference(ByVal Role As String, ByVal IdentityType As String, ByVal Sequence As Integer, ByVal IdentityID As Integer) As ActionResult
            _logger.Info("Request to delete Role {0} for Identity {1} ({2}).", Role, IdentityType, IdentityID)

            If Access.UserIsAdmin(User) = True Then
                If Not Role = "" Then
                    ' The reference is found by IdentityType, IdentityID and Sequence alone. Role
                    ' only guards the call and chooses the list to show next.
                    Context.DeleteRoleReference(IdentityType, IdentityID, Sequence)
                End If

                ' If this removed the last reference, List finds nothing and redirects on to
                ' Index.
                Return RedirectToAction("List", New With {.Role = Role})
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        Function Edit(ByVal Role As String) As ActionResult
            _logger.Info("Request to Edit Role {0}.", Role)

            If Access.UserIsAdmin(User) = True Then
                If Not Role = "" Then
                    Dim model As New RoleEditModel

                    ' Role holds the current name; NewRole starts as the same text and is what
                    ' Update renames it to.
                    model.Role = Role
                    model.NewRole = Role
                    ' Roles from GetDBRoles feed the view's drop-down, with Name as both value and
                    ' displayed text.
                    model.Roles = New SelectList(Context.GetDBRoles.ToList, "Name", "Name")
                    Return View("Edit", model)
                Else
                    Return RedirectToAction("Index")
                End If
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <HttpPost()> _
        Function Update(ByVal Role As String, ByVal NewRole As String, ByVal SaveChanges As String) As ActionResult
            _logger.Info("Request to update Role {0} with {1}.", Role, NewRole)

            If Access.UserIsAdmin(User) = True Then
                ' Cancel, or a blank current or new name, skips UpdateRole silently.
                If Not SaveChanges = MyRes.MDTResources.Cancel Then
                    If Not Role = "" Then
                        If Not NewRole = "" Then
                            Context.UpdateRole(Role, NewRole)
                        End If
                    End If
                End If
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

            ' Every post that passes the admin check ends here, saved or not.
            Return RedirectToAction("Index")
        End Function

        Function List(ByVal Role As String) As ActionResult
            _logger.Info("Request to list all references for Role {0}.", Role)

            If Access.UserIsAdmin(User) = True Then
                Dim model As List(Of Settings_ElementReferenceModel)

                ' ToList materialises the references once, so the count check and the view use the
                ' same list.
                model = Context.GetRoleReferences(Role).ToList
                ' Zero references gives nothing to show, so the user returns to the role list.
                If model.Count > 0 Then
                    Return View(model)
                Else
                    Return RedirectToAction("Index")
                End If
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

    End Class
End Namespace
