Imports SelraVik.MDT.Services
Imports NLog
Imports System.Web
Imports System.Web.Mvc

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Admin screens for packages as identities reference them: list, rename, delete, and list or
    ''' delete single references. Every action runs only after UserIsAdmin agrees and otherwise
    ''' redirects to Home/NoAccess.
    ''' </summary>
    <Authorize()>
    Public Class PackageController
        Inherits System.Web.Mvc.Controller

        Private _logger As Logger = LogManager.GetCurrentClassLogger()
        Private Context As New PackageService
        Private Access As New AccessService

        Function Index() As ActionResult
            _logger.Info("Request to show list of Packages")

            If Access.UserIsAdmin(User) = True Then
                ' GetPackages goes to the view as it comes, with no sorting here.
                Return View(Context.GetPackages)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <HttpPost()> _
        Function Delete(ByVal Package As String) As ActionResult
            _logger.Info("Request to Delete Package {0}.", Package)

            If Access.UserIsAdmin(User) = True Then
                ' In VB, = treats Nothing as equal to "", so a missing or blank name skips the
                ' delete but still returns to the list.
                If Not Package = "" Then
                    Context.DeletePackage(Package)
                End If

                Return RedirectToAction("Index")
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        <HttpPost()> _
        Function DeleteReference(ByVal Package As String, ByVal IdentityType As String, ByVal Sequence As Integer, ByVal IdentityID As Integer) As ActionResult
            _logger.Info("Request to delete Package {0} for Identity {1} ({2}).", Package, IdentityType, IdentityID)

            If Access.UserIsAdmin(User) = True Then
                If Not Package = "" Then
                    ' A reference is picked by IdentityType, IdentityID and Sequence. The package
                    ' name only guards the call and names the list to return to.
                    Context.DeletePackageReference(IdentityType, IdentityID, Sequence)
                End If

                ' Back to this package's reference list. If that was the last reference, List
                ' sends the user on to Index.
                Return RedirectToAction("List", New With {.Package = Package})
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        Function Edit(ByVal Package As String) As ActionResult
            _logger.Info("Request to Edit Package {0}.", Package)

            If Access.UserIsAdmin(User) = True Then
                If Not Package = "" Then
                    Dim model As New PackageEditModel

                    ' Package keeps the current name and NewPackage starts equal to it; Update
                    ' later renames from the first to the second.
                    model.Package = Package
                    model.NewPackage = Package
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
        Function Update(ByVal Package As String, ByVal NewPackage As String, ByVal SaveChanges As String) As ActionResult
            _logger.Info("Request to update Package {0} with {1}.", Package, NewPackage)

            If Access.UserIsAdmin(User) = True Then
                ' Cancel, or a blank old or new name, skips the rename without any message.
                If Not SaveChanges = MyRes.MDTResources.Cancel Then
                    If Not Package = "" Then
                        If Not NewPackage = "" Then
                            Context.UpdatePackage(Package, NewPackage)
                        End If
                    End If
                End If
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

            ' Reached after the admin branch whatever it decided, so every allowed post ends at
            ' the package list.
            Return RedirectToAction("Index")
        End Function

        Function List(ByVal Package As String) As ActionResult
            _logger.Info("Request to list all references for Package {0}.", Package)

            If Access.UserIsAdmin(User) = True Then
                Dim model As List(Of Settings_ElementReferenceModel)

                ' ToList runs the query once, so Count and the view see the same rows.
                model = Context.GetPackageReferences(Package).ToList
                ' With no references there is nothing to show, so the user goes back to Index
                ' rather than an empty page.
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
