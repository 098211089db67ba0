' Serves the web pages and Telerik grid calls that list, show, create, edit, delete and summarise
' Location records. Each action first asks AccessService about the current user, then calls
' LocationService. Page actions render a view or redirect, while the underscore-prefixed grid
' actions rebuild a GridModel from GetLocations with the posted SearchString. A refused check
' redirects to Home's NoAccess action, except in _Update, which only logs it and still returns the
' grid. Posted forms are bound into a LocationDetailsModel and checked through ModelState, and
' xVal rule violations from the save are added to ModelState so the same view can show them.
Imports System.Web.Mvc
Imports NLog
Imports Telerik.Web.Mvc

''' <summary>
''' The class-level Authorize attribute only requires a signed-in user for every action; the
''' per-record permission checks are done inside each action through access.
''' </summary>
<Authorize>
Public Class LocationController
    Inherits Controller

    ''' <summary>
    ''' Reads and writes the Location records; every action that touches data goes through this
    ''' instance, whichever constructor set it.
    ''' </summary>
    Private context As LocationService
    ''' <summary>
    ''' Decides per user and per Location id what is allowed; each action consults it before calling
    ''' context.
    ''' </summary>
    Private access As AccessService

    ''' <summary>
    ''' A single NLog logger named after this class, shared by all actions.
    ''' </summary>
    Private logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Initializes a new instance of the <see cref="LocationController" /> class.
    ''' </summary>
    Public Sub New()
        ' Used when the framework builds the controller with no arguments, so the controller
        ' creates its own services.
        context = New LocationService
        access = New AccessService

    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="LocationController" /> class.
    ''' </summary>
    ''' <param name="LocationService">The location service.</param>
    ''' <param name="AccessService">The access service.</param>
    Public Sub New(LocationService As LocationService, AccessService As AccessService)
        ' Stores the supplied services as given, so the caller chooses the instances every action
        ' uses.
        context = LocationService
        access = AccessService
    End Sub

#Region "List Actions"

    ''' <summary>
    ''' Renders a list of Locations
    ''' </summary>
    Function Index() As ActionResult
        logger.Info("Request to show list of Locations")
        Dim model = New LocationDetailsListModel

        ' Id 0 is the same id New, Create and _Create check, because no single Location is
        ' addressed; the set is also kept on the model handed to the view.
        model.AccessLevelSet = access.GetAccessLevelSet(User, "Location", 0)

        ' The And is a bit test converted to Boolean: a Details value that includes the Deny flag
        ' is refused even if other levels are set, and a value of exactly None is refused too.
        If model.AccessLevelSet.Details = AccessService.AccessLevel.None OrElse
            (model.AccessLevelSet.Details And AccessService.AccessLevel.Deny) Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Return View(model)
    End Function

    ''' <summary>
    ''' Renders a list of Locations
    ''' </summary>
    <GridAction()>
    Function _Index(Optional SearchString As String = "") As ActionResult

        ' Unlike Index, the grid data call asks a plain yes/no question for Read rather than
        ' reading the level set.
        If (access.HasAccess(User, "Location", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Read) = False) Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        ' SearchString defaults to an empty string when the grid posts none and is passed to
        ' GetLocations unchanged.
        Dim locations = context.GetLocations(SearchString)
        Return View(New Telerik.Web.Mvc.GridModel(Of LocationDetailsModel)(locations))
    End Function

#End Region

#Region "Details Actions"

    ''' <summary>
    ''' Gets the Details View for the selected Location
    ''' </summary>
    ''' <param name="Id">The selected Location's Id.</param>
    ''' <returns>ActionResult.</returns>
    Function Show(Id As Integer) As ActionResult
        logger.Info("Request to show Details of Location {0}.", Id)
        'Retrieve the details of the selected Location
        If access.HasAccess(User, "Location", Id, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Read) Then

            Dim location = New LocationDetailsModel
            location = context.GetLocation(Id)
            If location IsNot Nothing Then
                ' Read was already granted by HasAccess; the full level set is fetched separately
                ' so the Details view receives it on the model.
                location.AccessLevelSet = access.GetAccessLevelSet(User, "Location", Id)
                Return View("Details", location)
            End If
            ' A missing record sends the user back to the list rather than to NoAccess.
            logger.Warn("Location with ID {0} does not exist. Returning to Index.", Id)
            Return RedirectToAction("Index")
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>
    ''' Provides the view to create a new Location
    ''' </summary>
    Function [New]() As ActionResult
        logger.Info("Request to get view to create new Location.")
        ' Create permission is checked against id 0, since the new Location has no id yet.
        If access.HasAccess(User, "Location", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Create) Then

            Dim location = New LocationDetailsModel
            Return View("Create", location)
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>
    ''' Adds the supplied new Location to the database
    ''' </summary>
    Function Create(SaveChanges As String) As ActionResult
        Dim location = New LocationDetailsModel
        ' Binding happens first so that ModelState holds any binding and validation errors by the
        ' time IsValid is read below.
        TryUpdateModel(location)

        logger.Info("Request to create new Location.")
        If access.HasAccess(User, "Location", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Create) Then
            ' When the posted SaveChanges value equals the resource text Cancel, nothing is
            ' validated or saved and the user returns to the list.
            If SaveChanges <> MyRes.MDTResources.Cancel Then
                logger.Debug("Supplied Location Details: Location={0}.",
                             location.Location)
                If Me.ModelState.IsValid Then
                    Try
                        ' Save Location in Database
                        logger.Debug("Form validation successful. Adding object to database.")
                        ' AddLocation returns the stored model, and its ID sets the route value
                        ' for the Overview redirect.
                        location = context.AddLocation(location)
                        logger.Debug("Created new Location with ID {0}.", location.ID)
                        logger.Debug("Redirecting to Location Overview.")
                        Return RedirectToAction("Overview", New With {.id = location.ID})
                    Catch rulesException As xVal.ServerSide.RulesException
                        logger.Debug("RulesException from Database ({0}).", rulesException.Message)
                        ' The rule errors are copied into ModelState; control then leaves the If
                        ' and reaches the View call below, which shows them.
                        rulesException.AddModelStateErrors(ModelState)
                    Catch ex As Exception
                        logger.Warn("Unhandled exception. See ELMAH for details.")
                        ' Any other exception is logged briefly and rethrown with its original
                        ' stack trace.
                        Throw
                    End Try
                End If
                ' Form validation failed. Show the edit view and display the errors
                logger.Debug("Error in supplied Location object. Returning view to correct errors.")
                ' With no view name given, MVC uses the action's name, Create, for this view.
                Return View(location)
            Else
                Return RedirectToAction("Index")
            End If
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>
    ''' Adds the supplied new Location to the database
    ''' </summary>
    <GridAction>
    <AcceptVerbs(HttpVerbs.Post)>
    Function _Create(NewLocation As LocationDetailsModel, Optional SearchString As String = "") As ActionResult
        logger.Info("Request to create new Computer.")

        ' NewLocation is bound by MVC before this method runs, so ModelState already reflects its
        ' validation.
        If access.HasAccess(User, "Location", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Create) Then

            logger.Debug("Supplied Location Details: Location={0}.",
                         NewLocation.Location)
            If ModelState.IsValid Then
                Try
                    ' Save Location in Database
                    logger.Debug("Form validation successful. Adding object to database.")
                    NewLocation = context.AddLocation(NewLocation)
                    logger.Debug("Created new Location with ID {0}.", NewLocation.ID)
                    logger.Debug("Redirecting to Location Overview.")
                Catch rulesException As xVal.ServerSide.RulesException
                    logger.Debug("RulesException from Database ({0}).", rulesException.Message)
                    ' Rule errors stay in ModelState, and the grid result returned below carries
                    ' them back to the grid.
                    rulesException.AddModelStateErrors(ModelState)
                Catch ex As Exception
                    logger.Warn("Unhandled exception. See ELMAH for details.")
                    Throw
                End Try
            End If
        Else
            logger.Warn("User has no permission to execute requested action")
            ' Only this branch leaves without returning grid data.
            Return RedirectToAction("NoAccess", "Home")
        End If

        ' Return paged Data
        Return View(New Telerik.Web.Mvc.GridModel(context.GetLocations(SearchString)))
    End Function

#End Region

#Region "Edit Actions"

    ''' <summary>
    ''' Gets the Edit View for the selected Location
    ''' </summary>
    Function Edit(ID As Integer) As ActionResult
        logger.Info("Request to get view to edit Location {0}.", ID)

        ' Write permission is checked against the requested ID itself, before the record is
        ' loaded.
        If access.HasAccess(User, "Location", ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write) Then

            ' Retrieve the details of the selected Location
            Dim location As LocationDetailsModel = Nothing
            ' An ID of 0 or below skips the lookup, so location stays Nothing and the user is sent
            ' to Index; for example, Edit(0) never calls GetLocation.
            If ID > 0 Then
                location = context.GetLocation(ID)
            End If
            If location Is Nothing Then
                logger.Warn("Location with ID {0} does not exist. Returning to Index.", ID)
                Return RedirectToAction("Index")
            Else
                logger.Debug("Found Location. Returning view to edit Location.")
                Return View(location)
            End If
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>
    ''' Saves any modified values of the updated Location to the database
    ''' </summary>
    <HttpPost()>
    Function Update(SaveChanges As String) As ActionResult
        ' Retrieve the changed values from the collection
        Dim location = New LocationDetailsModel
        ' The form must be bound before the access check, because the posted ID decides which
        ' Location the Write permission is checked against.
        TryUpdateModel(location)

        logger.Info("Request to Update Location {0}.", location.ID)
        If access.HasAccess(User, "Location", location.ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write) Then
            If SaveChanges <> MyRes.MDTResources.Cancel Then
                logger.Debug("Supplied Location Details: Location={0}.",
                             location.Location)
                If Me.ModelState.IsValid Then
                    Try
                        ' Store Location in Database
                        logger.Debug("Form validation successful. Updating object in database.")
                        ' UpdateLocation returns the stored model, whose ID picks the Details page
                        ' to redirect to.
                        location = context.UpdateLocation(location)
                        logger.Debug("Updated Location with ID {0}.", location.ID)
                        logger.Debug("Redirecting to Location Details.")
                        ' Redirect to the Location Detail view
                        Return RedirectToAction("Show", New With {.id = location.ID})
                    Catch rulesException As xVal.ServerSide.RulesException
                        logger.Debug("RulesException from Database ({0}).", rulesException.Message)
                        rulesException.AddModelStateErrors(ModelState)
                    Catch ex As Exception
                        logger.Warn("Unhandled exception. See ELMAH for details.")
                        Throw
                    End Try
                End If
                ' Form validation failed. Show the edit view and display the errors
                logger.Debug("Error in supplied Location object. Returning view to correct errors.")
                ' The view name is given explicitly because the action is named Update, so the
                ' default lookup would not find the Edit view.
                Return View("Edit", location)
            Else
                ' Cancel skips validation and saving and returns to the Show page for the posted
                ' ID.
                Return RedirectToAction("Show", New With {.id = location.ID})
            End If
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")

    End Function

    ''' <summary>
    ''' Saves any modified values of the updated Location to the database
    ''' </summary>
    <GridAction()>
    <AcceptVerbs(HttpVerbs.Post)>
    Function _Update(EditLocation As LocationDetailsModel, Optional SearchString As String = "") As ActionResult

        logger.Info("Request to Update Location {0}.", EditLocation.ID)
        ' The ID checked comes from the posted grid row.
        If access.HasAccess(User, "Location", EditLocation.ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write) Then
            logger.Debug("Supplied Location Details: Name={0}.",
                         EditLocation.Location)
            If ModelState.IsValid Then
                Try
                    ' Store Location in Database
                    logger.Debug("Form validation successful. Updating object in database.")
                    ' On success nothing returns early; execution continues to the shared grid
                    ' refresh at the end.
                    EditLocation = context.UpdateLocation(EditLocation)
                    logger.Debug("Updated Location with ID {0}.", EditLocation.ID)
                    logger.Debug("Returning list of Locations with updated values.")
                Catch rulesException As xVal.ServerSide.RulesException
                    logger.Debug("RulesException from Database ({0}).", rulesException.Message)
                    rulesException.AddModelStateErrors(ModelState)
                Catch ex As Exception
                    logger.Warn("Unhandled exception. See ELMAH for details.")
                    Throw
                End Try
            End If
            logger.Debug("Error in supplied computer object. Returning view to correct errors.")
        Else
            ' A refusal here only logs; execution still falls through to return the current grid
            ' data.
            logger.Warn("User has no permission to execute requested action")
        End If

        ' At this point we got an error, return the Grid-View with the validation error message
        ' DataBind collection to the Grid
        Return View(New Telerik.Web.Mvc.GridModel(context.GetLocations(SearchString)))
    End Function

#End Region

#Region "Delete Actions"

    ''' <summary>
    ''' Deletes the supplied Location from the database
    ''' </summary>
    <HttpPost()>
    Function Delete(ID As Integer) As ActionResult
        logger.Info("Request to Delete Location {0}.", ID)
        ' Delete permission is checked for the given ID; the record's existence is not checked
        ' before DeleteLocation is called.
        If access.HasAccess(User, "Location", ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Delete) Then
            logger.Debug("Deleting Location.")
            context.DeleteLocation(ID)
            logger.Debug("Deleted Location from database.")
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
        ' Reached only after a successful delete, since the refusal branch returns earlier.
        Return RedirectToAction("Index")
    End Function

    ''' <summary>
    ''' Deletes the supplied Location from the database
    ''' </summary>
    <GridAction()>
    <AcceptVerbs(HttpVerbs.Post)>
    Function _Delete(ID As Integer, Optional SearchString As String = "") As ActionResult
        logger.Info("Request to Delete Location {0}.", ID)
        If access.HasAccess(User, "Location", ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Delete) Then
            logger.Debug("Deleting Location.")
            context.DeleteLocation(ID)
            logger.Debug("Deleted Location from database.")
            ' The grid is rebuilt after the delete, so the returned rows no longer include the
            ' removed Location.
            Return View(New Telerik.Web.Mvc.GridModel(context.GetLocations(SearchString)))
        End If
        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")

    End Function

#End Region

#Region "Overview Action"

    ''' <summary>
    ''' Renders the actions of the selected Location's Overview view
    ''' </summary>
    ''' <param name="id">The selected Location's Id.
    ''' </param>
    ''' <returns>ActionResult.</returns>
    Function Overview(ID As Integer) As ActionResult
        logger.Info("Requested overview of Location {0}.", ID)
        'Retrieve the details of the selected Location
        Dim AccessLevelSet As AccessLevelSet
        ' The level set is fetched once and used both for the permission test and on the
        ' OverviewModel.
        AccessLevelSet = access.GetAccessLevelSet(User, "Location", ID)
        ' Same rule as Index but with the condition inverted: the overview opens only when Details
        ' is not None and the Deny bit is clear, so a set carrying both Read and Deny is refused.
        If AccessLevelSet.Details <> AccessService.AccessLevel.None AndAlso
           (AccessLevelSet.Details And AccessService.AccessLevel.Deny) = 0 Then

            Dim location = context.GetLocation(ID)
            If location IsNot Nothing Then
                Dim model = New OverviewModel

                model.Identity = location
                model.AccessLevelSet = AccessLevelSet
                ' The shared OverviewModel holds the Location as Identity along with the name of
                ' the controller that built it.
                model.Controller = "Location"

                Return View(model)
            End If
            ' A permitted request for a missing Location ends on the list page rather than on
            ' NoAccess.
            logger.Warn("Location with ID {0} does not exist. Returning to Index.", ID)
            Return RedirectToAction("Index")
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

#End Region

End Class
