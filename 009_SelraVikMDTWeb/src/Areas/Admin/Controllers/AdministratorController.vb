Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Services
Imports NLog
Imports System.Web
Imports System.Web.Mvc
Imports Telerik.Web.Mvc

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Administrators are names with reference rows. These actions list, rename and delete them,
    ''' and remove single references, after an admin check.
    ''' </summary>
    <Authorize()>
    Public Class AdministratorController
        Inherits System.Web.Mvc.Controller

        Private _logger As Logger = LogManager.GetCurrentClassLogger()
        ''' <summary>
        ''' Both services are created per controller instance at field initialisation; there is no
        ''' constructor that accepts them.
        ''' </summary>
        Private Context As New AdministratorService
        Private Access As New AccessService

        ''' <summary>
        ''' Unlike the grid-backed pages, this list loads administrators straight into the view
        ''' model.
        ''' </summary>
        Function Index() As ActionResult
            _logger.Info("Request to show list of Administrators")

            If Access.UserIsAdmin(User) = True Then
                Dim model As IQueryable(Of ElementDetailsModel)

                model = Context.GetAdministrators
                Return View(model)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' A blank name is ignored without a message; either way the user returns to Index.
        ''' </summary>
        <HttpPost()> _
        Function Delete(ByVal Administrator As String) As ActionResult
            _logger.Info("Request to Delete Administrator {0}.", Administrator)

            If Access.UserIsAdmin(User) = True Then
                If Not Administrator = "" Then
                    Context.DeleteAdministrator(Administrator)
                End If

                Return RedirectToAction("Index")
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' IdentityType, IdentityID and Sequence together select the reference row. The
        ''' administrator name only guards the call and picks the redirect target. No return type is
        ''' declared, so the function returns Object.
        ''' </summary>
        <HttpPost()> _
        Function DeleteReference(ByVal Administrator As String, ByVal IdentityType As String, ByVal Sequence As Integer, ByVal IdentityID As Integer)
            _logger.Info("Request to delete Administrator {0} for Identity {1} ({2}).", Administrator, IdentityType, IdentityID)

            If Access.UserIsAdmin(User) = True Then
                If Not Administrator = "" Then
                    Context.DeleteAdministratorReference(IdentityType, IdentityID, Sequence)
                End If

                ' This returns to the same administrator's reference list, and List itself falls
                ' back to Index once no references remain.
                Return RedirectToAction("List", New With {.Administrator = Administrator})
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' Both fields start with the current name; Update receives the original and the edited
        ''' value and passes both to the service.
        ''' </summary>
        Function Edit(ByVal Administrator As String) As ActionResult
            _logger.Info("Request to Edit Administrator {0}.", Administrator)

            If Access.UserIsAdmin(User) = True Then
                If Not Administrator = "" Then
                    Dim model As New AdministratorEditModel

                    model.Administrator = Administrator
                    model.NewAdministrator = Administrator
                    Return View("Edit", model)
                Else
                    Return RedirectToAction("Index")
                End If
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If


        End Function

        ''' <summary>
        ''' SaveChanges carries the text of the pressed submit button. When it equals the localized
        ''' Cancel resource nothing changes, and a rename runs only when both names are non-empty.
        ''' </summary>
        <HttpPost()> _
        Function Update(ByVal Administrator As String, ByVal NewAdministrator As String, ByVal SaveChanges As String) As ActionResult
            _logger.Info("Request to update Administrator {0} with {1}.", Administrator, NewAdministrator)

            If Access.UserIsAdmin(User) = True Then
                If Not SaveChanges = MyRes.MDTResources.Cancel Then
                    If Not Administrator = "" Then
                        If Not NewAdministrator = "" Then
                            Context.UpdateAdministrator(Administrator, NewAdministrator)
                        End If
                    End If
                End If
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

            ' This is reached both after an update and after a skipped one; refused users have
            ' already returned above.
            Return RedirectToAction("Index")

        End Function

        ''' <summary>
        ''' Example: an administrator with zero references is redirected to Index instead of seeing
        ''' an empty list.
        ''' </summary>
        Function List(ByVal Administrator As String) As ActionResult
            _logger.Info("Request to list all references for Administrator {0}.", Administrator)

            If Access.UserIsAdmin(User) = True Then
                Dim model As List(Of Settings_ElementReferenceModel)

                ' ToList runs the query once, so the count check and the view use the same rows.
                model = Context.GetAdministratorReferences(Administrator).ToList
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

        ''' <summary>
        ''' This feeds the List page's grid. Unlike List, it returns an empty grid rather than
        ''' redirecting when there are no references.
        ''' </summary>
        <GridAction()> _
        Function _List(ByVal Administrator As String) As ActionResult
            If Access.UserIsAdmin(User) = True Then
                Dim model = Context.GetAdministratorReferences(Administrator)

                Return View(New GridModel(Of Settings_ElementReferenceModel)(model))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

    End Class
End Namespace
