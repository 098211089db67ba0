Imports System.Web.Mvc
Imports System.Web.Mvc.Ajax
Imports System.Web.Helpers
Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Logic
Imports System.Collections.Generic
Imports NLog

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Every action repeats an admin check through AccessService on top of the Authorize attribute.
    ''' Non-admins are redirected to the NoAccess action of the Home controller.
    ''' </summary>
    <Authorize()>
    Public Class ListController
        Inherits Controller

        Private Context As ListService = New ListService()
        Private access As AccessService = New AccessService
        Private logger As Logger = LogManager.GetCurrentClassLogger()

        '
        ' GET: /List/
        Function Index() As ActionResult

            logger.Info("Request to show list of Lists")
            If (access.UserIsAdmin(User)) Then
                ' Admins get the view of all lists from ListService.GetLists.
                Dim objLists = Context.GetLists
                Return View(objLists)
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' Logs the request and, for an admin, redirects to Index whatever the ID is.
        ''' </summary>
        <HttpPost()>
        Function Delete(ByVal ID As Integer) As ActionResult

            logger.Info("Request to Delete List ID {0}.", ID)
            If (access.UserIsAdmin(User)) Then
                If (ID > 0) Then
                End If

                Return RedirectToAction("Index")
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' Only the list ID is checked against zero. The entry is removed by ListEntryID alone. The
        ''' redirect names the Admin area so it returns to this list's Edit page.
        ''' </summary>
        <HttpPost()>
        Function DeleteEntry(ByVal ID As Integer, ByVal ListEntryID As Integer) As ActionResult

            logger.Info("Requested to Delete Entry {0} from List ID {1}", ListEntryID, ID)
            If (access.UserIsAdmin(User)) Then
                If (ID > 0) Then
                    Context.DeleteListEntry(ListEntryID)
                End If

                Return RedirectToAction("Edit", New With {.ID = ID, .area = "Admin"})
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' Gives the Create view an empty List for the form to bind to.
        ''' </summary>
        Function [New]() As ActionResult

            logger.Info("Request to get view to create new List.")
            If (access.UserIsAdmin(User)) Then
                Dim objnewList As New List
                Return View("Create", objnewList)
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' Cancel goes back to Index. Unlike Category and Group, the whole bound List, including
        ''' Multiple, is passed to AddList. The returned object replaces it and supplies the ID for
        ''' the Edit redirect. A RulesException sends the form back with its errors, and any other
        ''' exception is rethrown.
        ''' </summary>
        Function Create(ByVal List As List, ByVal SaveChanges As String) As ActionResult

            logger.Info("Request to create new List.")
            If (access.UserIsAdmin(User)) Then

                If (SaveChanges <> MyRes.MDTResources.Cancel) Then

                    logger.Debug("Supplied List Details: Name={0}, Description={1}, Multiple={2}.", List.Name, List.Description, List.Multiple)

                    If (ModelState.IsValid) Then
                        Try
                            logger.Debug("Form validation successful. Adding object to database.")

                            List = Context.AddList(List)

                            logger.Debug("Created new List with ID {0}.", List.ID)
                            logger.Debug("Redirecting to List Overview.")

                            Return RedirectToAction("Edit", New With {.id = List.ID})

                        Catch e As xVal.ServerSide.RulesException

                            logger.Debug("RulesException from Database ({0}).", e.Message)
                            e.AddModelStateErrors(ModelState, Nothing)

                        Catch e As Exception

                            logger.Warn("Unhandled exception. See ELMAH for details.")
                            Throw

                        End Try
                    End If

                    logger.Debug("Error in supplied computer object. Returning view to correct errors.")

                    Return View(List)
                Else

                    Return RedirectToAction("Index")

                End If
            Else

                logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})

            End If
        End Function

        ''' <summary>
        ''' This action renders the default Edit view, not a named one. The "Saved" flag from
        ''' TempData is copied into ViewData so it shows once after Update. An ID of zero or less
        ''' goes back to Index.
        ''' </summary>
        Function Edit(ByVal ID As Integer) As ActionResult

            logger.Info("Request to Edit List ID {0}.", ID)
            If (access.UserIsAdmin(User)) Then
                If (ID > 0) Then
                   ViewData("Saved") = TempData("Saved")
                   Return View(Context.GetList(ID))
                End If

                logger.Debug("No valid ID Supplied. Returning to Index")
                Return RedirectToAction("Index")
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' Cancel skips all changes. Otherwise name, description and the Multiple flag are saved
        ''' first, then entries are reordered, and then a new entry is added if one was given. The
        ''' action ends with a redirect to Edit.
        ''' </summary>
        <HttpPost()>
        Function Update(ByVal ID As Integer, ByVal Name As String, ByVal Description As String, ByVal Multiple As Boolean, ByVal Entries As FormCollection, ByVal SaveChanges As String, ByVal NewEntry As ListEntry) As ActionResult

            logger.Info("Request to update List ID {0} with name {1} and description {2}.", ID, Name, Description)
            If (access.UserIsAdmin(User)) Then
                If (SaveChanges <> MyRes.MDTResources.Cancel) Then

                    Context.UpdateList(ID, Name, Description, Multiple)

                    Dim Element, Value As String
                    Dim i As Integer = 0

                    ' Keys that contain "Entries_" are numbered from 1 in the order they were
                    ' posted. Each value is turned into an entry ID with CInt, and a value that is
                    ' not numeric makes CInt throw. UpdateEntrySequence gets no list ID, so the
                    ' entry ID alone decides which row is moved.
                    For Each Element In Entries.AllKeys
                        If (Element.Contains("Entries_")) Then
                            i += 1
                            Value = Element
                            Context.UpdateEntrySequence(CInt(Entries(Element)), i)
                        End If
                    Next

                    ' A new entry is added only when it has non-empty Text. Its ListID is taken
                    ' from the posted ID.
                    If Not (NewEntry Is Nothing) AndAlso (Not String.IsNullOrEmpty(NewEntry.Text)) Then
                        NewEntry.ListID = ID
                        Context.AddListEntry(NewEntry)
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
    End Class

End Namespace
