Imports System.Web.Mvc
Imports System.Web.Mvc.Ajax
Imports System.Web.Helpers
Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Logic
Imports Telerik.Web.Mvc
Imports NLog

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Every action repeats an admin check through AccessService on top of the Authorize attribute.
    ''' A signed-in user who is not an admin is sent to the NoAccess action of the Home controller.
    ''' The empty area route value makes that redirect leave the Admin area.
    ''' </summary>
    <Authorize()>
    Public Class CategoryController
        Inherits Controller

        '
        ' GET: /Category/

        Private Context As CategoryService = New CategoryService()
        ''' <summary>
        ''' One AccessService is created with each controller instance. Every action asks it whether
        ''' the current User is an admin before doing any work.
        ''' </summary>
        Private access As AccessService = New AccessService
        Private logger As Logger = LogManager.GetCurrentClassLogger()

        ''' <summary>
        ''' Admins get the view of all categories from CategoryService.GetCategories. Anyone else
        ''' falls through to the NoAccess redirect below.
        ''' </summary>
        Function Index() As ActionResult

            logger.Info("Request to show list of Categories")
            If (access.UserIsAdmin(User)) Then
                Dim objsip = Context.GetCategories
                Return View(objsip)
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' An ID of zero or less skips the service call. The admin is still redirected to Index, so
        ''' a bad ID looks the same as a successful delete.
        ''' </summary>
        <HttpPost()>
        Function Delete(ByVal ID As Integer) As ActionResult

            logger.Info("Request to Delete Category ID {0}.", ID)
            If (access.UserIsAdmin(User)) Then
                If (ID > 0) Then
                    Context.DeleteCategory(ID)
                End If

                Return RedirectToAction("Index")
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' The setting is picked by the category ID together with its Name. As with Delete, an ID
        ''' of zero or less skips the removal but still returns to Index.
        ''' </summary>
        <HttpPost()>
        Function DeleteSetting(ByVal ID As Integer, ByVal Name As String) As ActionResult

            logger.Info("Requested to Delete Setting {0} from Category ID {1}", Name, ID)
            If (access.UserIsAdmin(User)) Then
                If (ID > 0) Then
                    Context.DeleteSetting(ID, Name)
                End If

                Return RedirectToAction("Index")
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' Unlike the other deletes, this one has no guard on the IDs. Note the argument order: the
        ''' service takes IdentityID before Sequence, which is the reverse of this method's
        ''' parameters. Afterwards it redirects to List for the same category name. If that was the
        ''' last reference, List sends the admin on to Index.
        ''' </summary>
        <HttpPost()>
        Function DeleteReference(ByVal Category As String, ByVal IdentityType As String, ByVal Sequence As Integer, ByVal IdentityID As Integer) As Object

            logger.Info("Request to delete Category {0} for Identity {1} ({2}).", Category, IdentityType, IdentityID)
            If (access.UserIsAdmin(User)) Then
                Context.DeleteCategoryReference(Category, IdentityType, IdentityID, Sequence)
                Return RedirectToAction("List", New With {.Category = Category})
            Else
                logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
            End If
        End Function

        ''' <summary>
        ''' Gives the Create view an empty Category so the form binds to a fresh object.
        ''' </summary>
        Function [New]() As ActionResult

            logger.Info("Request to get view to create new Category.")
            If (access.UserIsAdmin(User)) Then
                Dim objNewCategory As New Category
                Return View("Create", objNewCategory)
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' SaveChanges holds the caption of the submit button that was pressed. It is compared with
        ''' the localized Cancel text, and pressing Cancel skips all work and returns to Index. On a
        ''' valid model the category is stored and the admin lands on its Edit page. Otherwise the
        ''' form is shown again with the errors.
        ''' </summary>
        Function Create(ByVal Category As Category, ByVal SaveChanges As String) As ActionResult

            logger.Info("Request to create new Category.")
            If (access.UserIsAdmin(User)) Then

                If (SaveChanges <> MyRes.MDTResources.Cancel) Then

                    logger.Debug("Supplied Category Details: Name={0}, Description={1}.", Category.Name, Category.Description)

                    If (ModelState.IsValid) Then

                        Try

                            logger.Debug("Form validation successful. Adding object to database.")

                            ' Category is replaced by the object the service returns. That is why
                            ' the next lines can read the new ID from it.
                            Category = Context.Add(Category.Name, Category.Description)

                            logger.Debug("Created new category with ID {0}.", Category.ID)
                            logger.Debug("Redirecting to Category Overview.")

                            Return RedirectToAction("Edit", New With {.id = Category.ID})

                        Catch e As xVal.ServerSide.RulesException

                            logger.Debug("RulesException from Database ({0}).", e.Message)
                            ' After the rule errors are copied into ModelState, control leaves the
                            ' Try. It reaches the View(Category) return below, still holding the
                            ' form data that was bound.
                            e.AddModelStateErrors(ModelState, Nothing)

                        Catch e As Exception

                            logger.Warn("Unhandled exception. See ELMAH for details.")
                            Throw

                        End Try
                    End If

                    logger.Debug("Error in supplied computer object. Returning view to correct errors.")

                    ' This line is reached either when ModelState was invalid or after a
                    ' RulesException.
                    Return View(Category)
                Else

                    Return RedirectToAction("Index")

                End If
            Else

                logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})

            End If
        End Function

        ''' <summary>
        ''' Update puts the "Saved" flag into TempData, which lives through one redirect. Copying it
        ''' into ViewData lets the Edit view show a save confirmation only on the first load after a
        ''' save. An ID of zero or less goes back to Index.
        ''' </summary>
        Function Edit(ByVal ID As Integer) As ActionResult

            logger.Info("Request to Edit Category ID {0}.", ID)
            If (access.UserIsAdmin(User)) Then
                If (ID > 0) Then
                    ViewData("Saved") = TempData("Saved")
                    Return View("Edit", Context.GetCategory(ID))
                End If
                logger.Debug("No valid ID Supplied. Returning to Index")
                Return RedirectToAction("Index")
                
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' Pressing Cancel skips every change. Otherwise the name and description are saved first,
        ''' then the setting order is updated, then an optional new setting is added. The action
        ''' ends with a redirect to Edit (post-redirect-get) so that reloading the page does not
        ''' post the form again.
        ''' </summary>
        <HttpPost()>
        Function Update(ByVal ID As Integer, ByVal Name As String, ByVal Description As String, ByVal AllElements As FormCollection, ByVal SaveChanges As String, ByVal NewSetting As Settings_Category) As ActionResult

            logger.Info("Request to update Category ID {0} with name {1} and description {2}.", ID, Name, Description)
            If (access.UserIsAdmin(User)) Then
                If (SaveChanges <> MyRes.MDTResources.Cancel) Then

                    Context.UpdateCategory(ID, Name, Description)

                    Dim Element, Value As String
                    Dim i As Integer = 0

                    ' Every form key that contains "Setting_" counts as one setting in the order
                    ' the keys were posted, numbered from 1. For example, the keys Setting_a,
                    ' Name, Setting_b lead to UpdateSettingSequence(ID, value of Setting_a, 1) and
                    ' then (ID, value of Setting_b, 2). Contains matches the text anywhere in a
                    ' key, not only at its start.
                    For Each Element In AllElements.AllKeys
                        If (Element.Contains("Setting_")) Then
                            i += 1
                            Value = Element
                            Context.UpdateSettingSequence(ID, AllElements(Element), i)
                        End If
                    Next

                    ' A new setting is added only when one was bound and has a non-empty
                    ' Column_Name. It is first tied to this category by setting CategoryID to the
                    ' posted ID.
                    If Not (NewSetting Is Nothing) AndAlso (NewSetting.Column_Name <> "") Then
                        NewSetting.CategoryID = ID
                        Context.AddSetting(NewSetting)
                    End If

                    TempData("Saved") = "True"
                    Return RedirectToAction("Edit", New With {.id = ID})
                Else
                    Return RedirectToAction("Index")
                End If
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' The references are turned into a list so they can be counted. An empty result sends the
        ''' admin to Index instead of showing an empty list.
        ''' </summary>
        Function List(ByVal Category As String) As ActionResult

            logger.Info("Request to list all references for Category {0}.", Category)
            If (access.UserIsAdmin(User)) Then
                Dim objList = Context.GetCategoryReferences(Category).ToList

                If (objList.Count > 0) Then
                    Return View(objList)
                Else
                    Return RedirectToAction("Index")
                End If
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' This action serves the Telerik grid's data requests. It wraps the same references in a
        ''' GridModel and, unlike List, does not redirect when the result is empty.
        ''' </summary>
        <GridAction()>
        Function _List(ByVal Category As String) As ActionResult

            If (access.UserIsAdmin(User)) Then
                Dim objList = Context.GetCategoryReferences(Category)
                Return View(New GridModel(Of Settings_ElementReferenceModel)(objList))
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

    End Class

End Namespace
