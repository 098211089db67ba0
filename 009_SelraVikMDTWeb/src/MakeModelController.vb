Imports System.Web.Mvc
Imports NLog
Imports Telerik.Web.Mvc

''' <summary>
''' MakeModelController implements the CRUD actions for the MakeModel Entity
''' </summary>
<Authorize>
Public Class MakeModelController
    Inherits Controller

    Private context As MakeModelService
    Private access As AccessService

    Private logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Initializes a new instance of the <see cref="MakeModelController" /> class.
    ''' </summary>
    Public Sub New()
        context = New MakeModelService
        access = New AccessService

    End Sub

    ''' <summary>
    ''' This overload lets both services be supplied from outside. The parameterless constructor
    ''' above creates its own.
    ''' </summary>
    Public Sub New(MakeModelService As MakeModelService, AccessService As AccessService)
        context = MakeModelService
        access = AccessService
    End Sub

#Region "List Actions"

    ''' <summary>
    ''' Renders the MakeModel list page. The only condition is that the user's Details level for
    ''' id 0 is neither None nor denied.
    ''' </summary>
    Function Index() As ActionResult
        logger.Info("Request to show list of MakeModels")
        Dim model As New MakeModelDetailsListModel

        ' Can the user view the details?
        model.AccessLevelSet = access.GetAccessLevelSet(User, "MakeModel", 0)

        ' Deny overrides any other bits in Details, so a set Deny bit refuses access even when
        ' Read is also present.
        If model.AccessLevelSet.Details = AccessService.AccessLevel.None OrElse
           (model.AccessLevelSet.Details And AccessService.AccessLevel.Deny) Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Return View(model)
    End Function

    ''' <summary>
    ''' Grid data for the list. It checks Read against id 0, the same id Index uses for its
    ''' page-level check.
    ''' </summary>
    <GridAction()>
    Function _Index(Optional SearchString As String = "") As ActionResult
        ' Can the user view the details?
        If (access.HasAccess(User, "MakeModel", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Read) = False) Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        ' SearchString is empty when the grid sends none. It is passed to GetMakeModels
        ' unchanged.
        Dim result = context.GetMakeModels(SearchString)
        Return View(New Telerik.Web.Mvc.GridModel(Of MakeModelDetailsModel)(result))
    End Function
#End Region

#Region "Details Actions"
    ''' <summary>
    ''' Shows the details of the supplied MakeModel
    ''' </summary>
    ''' <param name="Id">The Id of the MakeModel which should be shown.</param>
    Function Show(Id As Integer) As ActionResult
        logger.Info("Request to show Details of MakeModel {0}.", Id)
        ' Can the user view the details?
        If access.HasAccess(User, "MakeModel", Id, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Read) Then

            ' Retrieve the details of the selected MakeModel
            Dim MakeModel = New MakeModelDetailsModel
            ' When GetMakeModel gives Nothing for this id, the user is sent back to the list
            ' instead of getting an error page.
            MakeModel = context.GetMakeModel(Id)
            If MakeModel IsNot Nothing Then
                ' The levels are fetched for this id only after the record is found, so the
                ' Details view gets the record's own levels rather than the list-level ones.
                MakeModel.AccessLevelSet = access.GetAccessLevelSet(User, "MakeModel", Id)
                Return View("Details", MakeModel)
            End If
            logger.Warn("MakeModel with ID {0} does not exist. Returning to Index.", Id)
            Return RedirectToAction("Index")
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>
    ''' Returns the view to create a new MakeModel
    ''' </summary>
    Function [New]() As ActionResult
        logger.Info("Request to get view to create new MakeModel.")
        ' A new MakeModel has no id yet, so Create rights are checked against id 0.
        If access.HasAccess(User, "MakeModel", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Create) Then
            Dim MakeModel = New MakeModelDetailsModel
            Return View("Create", MakeModel)
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>
    ''' Adds the supplied new MakeModel to the database
    ''' </summary>
    Function Create(SaveChanges As String) As ActionResult
        ' Create new MakeModel
        Dim MakeModel = New MakeModelDetailsModel
        ' Binding happens before the access check. The Boolean result is not used; binding
        ' errors remain in ModelState and are picked up by the IsValid test.
        TryUpdateModel(MakeModel)

        logger.Info("Request to create new MakeModel.")
        ' Can the user create the MakeModel?
        If access.HasAccess(User, "MakeModel", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Create) Then
            ' When SaveChanges equals the Cancel resource text, the action returns to the list
            ' with nothing validated or saved.
            If SaveChanges <> MyRes.MDTResources.Cancel Then
                logger.Debug("Supplied MakeModel Details: Make={0}, Model={1}.",
                             MakeModel.Make, MakeModel.Model)
                If ModelState.IsValid Then
                    Try
                        ' Save MakeModel in Database
                        logger.Debug("Form validation successful. Adding object to database.")
                        ' The object returned by AddMakeModel replaces the local one, so the
                        ' Overview redirect uses the newly assigned ID.
                        MakeModel = context.AddMakeModel(MakeModel)
                        logger.Debug("Created new MakeModel with ID {0}.", MakeModel.ID)
                        logger.Debug("Redirecting to MakeModel Overview.")
                        Return RedirectToAction("Overview", New With {.id = MakeModel.ID})
                    Catch rulesException As xVal.ServerSide.RulesException
                        ' Could not save MakeModel. Return validation messages
                        logger.Debug("RulesException from Database ({0}).", rulesException.Message)
                        ' Rule violations from the data layer become ModelState errors.
                        ' Execution falls through to the form redisplay below, which shows
                        ' them next to the fields.
                        rulesException.AddModelStateErrors(ModelState)
                    Catch ex As Exception
                        logger.Warn("Unhandled exception. See ELMAH for details.")
                        ' Other exceptions are rethrown unchanged after the warning is logged.
                        ' A bare Throw keeps the original stack trace.
                        Throw
                    End Try
                End If
                ' Form validation failed. Show the edit view and display the errors
                logger.Debug("Error in supplied MakeModel object. Returning view to correct errors.")
                Return View(MakeModel)
            Else
                Return RedirectToAction("Index")
            End If
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>
    ''' Adds the supplied new MakeModel to the database
    ''' </summary>
    <GridAction>
    <AcceptVerbs(HttpVerbs.Post)>
    Function _Create(NewMakeModel As MakeModelDetailsModel, Optional SearchString As String = "") As ActionResult
        logger.Info("Request to create new MakeModel.")
        ' Can the user create the MakeModel?
        If access.HasAccess(User, "MakeModel", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Create) Then

            logger.Debug("Supplied MakeModel Details: Make={0}, Model={1}.",
                         NewMakeModel.Make, NewMakeModel.Model)
            ' Invalid input skips the save, but the grid data at the end is still returned.
            ' Any errors stay in ModelState for the grid response.
            If ModelState.IsValid Then
                Try
                    ' Save MakeModel in Database
                    logger.Debug("Form validation successful. Adding object to database.")
                    ' On success no separate response is built. The method reaches the same
                    ' grid return as the failure path, and that return now includes the new
                    ' row.
                    NewMakeModel = context.AddMakeModel(NewMakeModel)
                    logger.Debug("Created new MakeModel with ID {0}.", NewMakeModel.ID)
                    logger.Debug("Redirecting to MakeModel Overview.")
                Catch rulesException As xVal.ServerSide.RulesException
                    ' Could not save MakeModel. Return validation messages
                    logger.Debug("RulesException from Database ({0}).", rulesException.Message)
                    rulesException.AddModelStateErrors(ModelState)
                Catch ex As Exception
                    logger.Warn("Unhandled exception. See ELMAH for details.")
                    Throw
                End Try
            End If
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        ' Return paged Data
        Return View(New Telerik.Web.Mvc.GridModel(context.GetMakeModels(SearchString)))
    End Function

#End Region

#Region "Edit Actions"
    ''' <summary>
    ''' Gets the Edit View for the selected MakeModel
    ''' </summary>
    Function Edit(ID As Integer) As ActionResult
        logger.Info("Request to get view to edit MakeModel {0}.", ID)

        ' Can the user edit the details?
        If access.HasAccess(User, "MakeModel", ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write) Then

            ' Retrieve the details Of the selected MakeModel
            Dim MakeModel As MakeModelDetailsModel = Nothing
            ' Ids of zero or less are never looked up. They lead back to the list the same way
            ' a missing record does.
            If ID > 0 Then
                MakeModel = context.GetMakeModel(ID)
            End If
            If MakeModel Is Nothing Then
                logger.Warn("MakeModel with ID {0} does not exist. Returning to Index.", ID)
                Return RedirectToAction("Index")
            Else
                logger.Debug("Found MakeModel. Returning view to edit MakeModel.")
                Return View(MakeModel)
            End If
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>
    ''' Saves any modified values Of the updated MakeModel to the database-
    ''' </summary>
    <HttpPost()>
    Function Update(SaveChanges As String) As ActionResult
        ' Retrieve the changed values from the collection
        Dim MakeModel = New MakeModelDetailsModel
        ' The form must be bound first, because the Write check below uses the ID taken from
        ' the posted values.
        TryUpdateModel(MakeModel)

        logger.Info("Request to Update MakeModel {0}.", MakeModel.ID)
        ' Can the user update the details?
        If access.HasAccess(User, "MakeModel", MakeModel.ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write) Then
            ' Cancel returns to the Details view of the posted ID without saving.
            If SaveChanges <> MyRes.MDTResources.Cancel Then
                logger.Debug("Supplied MakeModel Details: Make={0}, Model={1}.",
                             MakeModel.Make, MakeModel.Model)
                If ModelState.IsValid Then
                    Try
                        ' Store MakeModel in Database
                        logger.Debug("Form validation successful. Updating object in database.")
                        MakeModel = context.UpdateMakeModel(MakeModel)
                        logger.Debug("Updated MakeModel with ID {0}.", MakeModel.ID)
                        logger.Debug("Redirecting to MakeModel Details.")
                        ' Redirect to the MakeModel Detail view
                        Return RedirectToAction("Show", New With {.id = MakeModel.ID})
                    Catch rulesException As xVal.ServerSide.RulesException
                        ' Could not save MakeModel. Return validation messages
                        logger.Debug("RulesException from Database ({0}).", rulesException.Message)
                        rulesException.AddModelStateErrors(ModelState)
                    Catch ex As Exception
                        logger.Warn("Unhandled exception. See ELMAH for details.")
                        Throw
                    End Try
                End If
                ' Form validation failed. Show the edit view and display the errors
                logger.Debug("Error in supplied MakeModel object. Returning view to correct errors.")
                ' The view is named explicitly because this action is Update. Without the
                ' name, MVC would look for an Update view.
                Return View("Edit", MakeModel)
            Else
                Return RedirectToAction("Show", New With {.id = MakeModel.ID})
            End If
        End If
        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function
    ''' <summary>
    ''' Saves any modified values of the updated MakeModel to the database
    ''' </summary>
    <GridAction()>
    <AcceptVerbs(HttpVerbs.Post)>
    Function _Update(EditMakeModel As MakeModelDetailsModel, Optional SearchString As String = "") As ActionResult

        logger.Info("Request to Update MakeModel {0}.", EditMakeModel.ID)
        ' Can the user update the details?
        If access.HasAccess(User, "MakeModel", EditMakeModel.ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write) Then
            logger.Debug("Supplied MakeModel Details: Make={0}, Model={1}.",
                         EditMakeModel.Make, EditMakeModel.Model)
            ' A failed validation and a RulesException both end at the same grid return, with
            ' their messages left in ModelState.
            If ModelState.IsValid Then
                Try
                    ' Store MakeModel in Database
                    logger.Debug("Form validation successful. Updating object in database.")
                    EditMakeModel = context.UpdateMakeModel(EditMakeModel)
                    logger.Debug("Updated MakeModel with ID {0}.", EditMakeModel.ID)
                    logger.Debug("Returning list of MakeModels with updated values.")
                Catch rulesException As xVal.ServerSide.RulesException
                    ' Could not save MakeModel. Return validation messages
                    logger.Debug("RulesException from Database ({0}).", rulesException.Message)
                    rulesException.AddModelStateErrors(ModelState)
                Catch ex As Exception
                    logger.Warn("Unhandled exception. See ELMAH for details.")
                    Throw
                End Try
            End If
            logger.Debug("Error in supplied computer object. Returning view to correct errors.")
        Else
            logger.Warn("User has no permission to execute requested action")
        End If

        ' At this point we got an error, return the Grid-View with the validation error message
        ' DataBind collection to the Grid
        Return View(New Telerik.Web.Mvc.GridModel(context.GetMakeModels(SearchString)))
    End Function
#End Region

#Region "Delete Actions"
    ''' <summary>
    ''' Deletes the supplied MakeModel from the database
    ''' </summary>
    <HttpPost()>
    Function Delete(ID As Integer) As ActionResult
        logger.Info("Request to Delete MakeModel {0}.", ID)
        If access.HasAccess(User, "MakeModel", ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Delete) Then
            logger.Debug("Deleting MakeModel.")
            context.DeleteMakeModel(ID)
            logger.Debug("Deleted MakeModel from database.")
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
        Return RedirectToAction("Index")
    End Function

    ''' <summary>
    ''' Deletes the supplied MakeModel from the database
    ''' </summary>
    <AcceptVerbs(HttpVerbs.Post)>
    <GridAction()>
    Function _Delete(ID As Integer, Optional SearchString As String = "") As ActionResult
        logger.Info("Request to Delete MakeModel {0}.", ID)
        If access.HasAccess(User, "MakeModel", ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Delete) Then
            logger.Debug("Deleting MakeModel.")
            context.DeleteMakeModel(ID)
            logger.Debug("Deleted MakeModel from database.")
            ' The list is rebuilt with the caller's SearchString, so the grid keeps its
            ' current filter after the row is removed.
            Return View(New Telerik.Web.Mvc.GridModel(context.GetMakeModels(SearchString)))
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function
#End Region

#Region "Overview Action"
    ''' <summary>
    ''' Retrieves the actions of the selected MakeModel's Overview view
    ''' </summary>
    ''' <param name="ID">The Id of the MakeModel which should be shown.
    ''' </param>
    ''' <returns>ActionResult.</returns>
    Function Overview(ID As Integer) As ActionResult
        logger.Info("Requested overview of MakeModel {0}.", ID)
        'Retrieve the details of the selected MakeModel
        Dim AccessLevelSet As AccessLevelSet
        ' The level set is fetched once and serves both the check and the model, so the view
        ' shows exactly the levels that passed.
        AccessLevelSet = access.GetAccessLevelSet(User, "MakeModel", ID)
        ' This is the same rule as Index: Details must not be None and the Deny bit must be
        ' clear.
        If AccessLevelSet.Details <> AccessService.AccessLevel.None AndAlso
           (AccessLevelSet.Details And AccessService.AccessLevel.Deny) = 0 Then

            Dim MakeModel = context.GetMakeModel(ID)
            If MakeModel IsNot Nothing Then
                Dim model = New OverviewModel

                model.Identity = MakeModel
                model.AccessLevelSet = AccessLevelSet
                ' The controller name is stored on the shared OverviewModel, because Identity
                ' alone does not say which entity it holds.
                model.Controller = "MakeModel"

                Return View(model)
            End If
            logger.Warn("MakeModel with ID {0} does not exist. Returning to Index.", ID)
            Return RedirectToAction("Index")
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

#End Region

End Class
