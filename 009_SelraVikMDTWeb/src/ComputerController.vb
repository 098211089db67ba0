' Serves the Computer pages: a list, details, an overview, and the create, edit and delete forms.
' The actions whose names start with an underscore answer Telerik grid calls by returning a
' GridModel rebuilt from GetComputers with the grid's SearchString. Every action first asks the
' AccessService what rights the current User has on the "Computer" type, for either a record ID or
' 0. Most actions redirect to Home/NoAccess when the right is missing. Records move between
' ComputerService and ComputerDetailsModel objects, and RulesException errors from the service are
' copied into ModelState so the same view can show them.
Imports System.Web.Mvc
Imports System.XML
Imports Omu.ValueInjecter
Imports SelraVik.MDT.Model
Imports xVal.ServerSide
Imports Telerik.Web.Mvc

''' <summary>Handles all requests for Computer Object requests</summary>
<Authorize>
Public Class ComputerController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Data service for computers, set once by a constructor and used by every action to read, add,
    ''' update and delete ComputerDetailsModel records.
    ''' </summary>
    Private context As ComputerService
    ''' <summary>
    ''' Permission lookups keyed by the signed-in User, an object type name, an ID and a
    ''' configuration area such as Details.
    ''' </summary>
    Private access As AccessService

    Private logger As NLog.Logger

    ''' <summary>Initializes a new instance of the ComputerController class.</summary>
    Public Sub New()
        ' The parameterless constructor builds its own services, so the controller works without
        ' any injection setup. The logger is named after this class.
        Me.logger = NLog.LogManager.GetCurrentClassLogger()

        Me.context = New ComputerService
        Me.access = New AccessService()
    End Sub

    ''' <summary>Initializes a new instance of the ComputerController class for IoC.</summary>
    Public Sub New(ComputerService As ComputerService,
                   AccessService As AccessService)
        ' Same setup as the default constructor, but the caller supplies the services, which lets
        ' a container or a test provide them.
        Me.logger = NLog.LogManager.GetCurrentClassLogger()

        Me.context = ComputerService
        Me.access = AccessService
    End Sub

    ''' <summary>Returns View for list of Computers.</summary>
    Function Index() As ActionResult
        logger.Info("Request to show list of Computers")

        Dim ComputerList As New ComputerDetailsListModel

        ' ID 0 asks for the rights on computers in general rather than on one record. The
        ' resulting set is also handed to the list view.
        ComputerList.AccessLevelSet = access.GetAccessLevelSet(User, "Computer", 0)
        ' Access is refused when the Details level is None, or when the Deny bit is present even
        ' alongside other bits. And binds tighter than OrElse, so a set holding Read plus Deny
        ' gives a nonzero mask and the user is redirected.
        If ComputerList.AccessLevelSet.Details = AccessService.AccessLevel.None OrElse
           ComputerList.AccessLevelSet.Details And AccessService.AccessLevel.Deny Then

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Return View(ComputerList)
    End Function

    ''' <summary>Returns view for list of Computers.</summary>
    <GridAction>
    Function _Index(Optional SearchString As String = "") As ActionResult
        ' Grid data call that needs Read on Details. SearchString is empty when the grid sends
        ' none and is passed unchanged to GetComputers for filtering.
        If access.HasAccess(User, "Computer", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Read) Then
            Dim result = context.GetComputers(SearchString)

            'Return view with computer
            Return View(New GridModel(Of ComputerDetailsModel)(result))
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")

    End Function

    ''' <summary>Returns Computer information as partial view for list of Computers</summary>
    Function Show(ByVal Id As Integer) As ActionResult
        logger.Info("Request to show Details of Computer {0}.", Id)

        ' The Read right is checked for this specific ID, so rights set on a single record apply.
        If access.HasAccess(User, "Computer", Id, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Read) Then

            'Retrieve computer, redirect to Index if computer doesn't exist
            Dim Computer As New ComputerDetailsModel
            Computer = context.GetComputer(Id)
            If Not Computer Is Nothing Then
                'Return Details view with computer
                Computer.AccessLevelSet = access.GetAccessLevelSet(User, "Computer", Id)
                Return View("Details", Computer)
            Else
                logger.Warn("Computer with ID {0} does not exist. Returning to Index.", Id)
                Return RedirectToAction("Index")
            End If
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>Returns view to create new Computer.</summary>
    Function [New]() As ActionResult
        logger.Info("Request to get view to create new Computer.")

        ' The Create right is checked with ID 0 because the record does not exist yet.
        If access.HasAccess(User, "Computer", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Create) Then

            'Create new (and empty) computer and return Create view
            Dim Computer As New ComputerDetailsModel
            Return View("Create", Computer)
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>Adds a new Computer.</summary>
    Function Create(ByVal Computer As ComputerDetailsModel, ByVal SaveChanges As String) As ActionResult
        logger.Info("Request to create new Computer.")

        ' The right is checked again on the post because this action can be called without going
        ' through New first.
        If access.HasAccess(User, "Computer", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Create) Then

            ' SaveChanges holds the caption of the pressed submit button. When it equals the
            ' localized Cancel text, nothing is validated or saved and the user returns to the
            ' list.
            If SaveChanges <> MyRes.MDTResources.Cancel Then

                logger.Debug("Supplied Computer Details: Description={0}, SerialNumber={1}, AssetTag={2}, UUID={3}, MAC={4}.", Computer.Description, Computer.SerialNumber, Computer.AssetTag, Computer.UUID, Computer.MacAddress)

                ' Only a model that passed binding validation is sent to the database. Otherwise
                ' the Create view is shown again with the posted values and their errors.
                If ModelState.IsValid Then

                    Try
                        logger.Debug("Form validation successful. Adding object to database.")
                        ' AddComputer returns the stored computer, and its ID is what the Overview
                        ' redirect uses.
                        Computer = context.AddComputer(Computer)

                        logger.Debug("Created new computer with ID {0}.", Computer.ID)
                        logger.Debug("Redirecting to Computer Overview.")

                        Return RedirectToAction("Overview", New With {.id = Computer.ID})
                    Catch e As RulesException
                        logger.Debug("RulesException from Database ({0}).", e.Message)
                        ' Business-rule violations raised by the service become field errors in
                        ' ModelState, and execution falls through to redisplay the form.
                        e.AddModelStateErrors(ModelState)
                    Catch ex As Exception

                        logger.Warn("Unhandled exception. See ELMAH for details.")
                        ' Any other exception is logged and rethrown unchanged, so the
                        ' application's error handling still receives it.
                        Throw
                    End Try

                End If

                logger.Debug("Error in supplied computer object. Returning view to correct errors.")
                Return View(Computer)
            Else
                Return RedirectToAction("Index")
            End If
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>Adds a new Computer.</summary>
    <GridAction, AcceptVerbs(HttpVerbs.Post)>
    Function _Create(ByVal Computer As ComputerDetailsModel, Optional ByVal SearchString As String = "") As ActionResult
        ' Grid insert. Unlike Create it never redirects after a save attempt: whether the add
        ' succeeds or raises rule errors, the reply is the whole list filtered by SearchString so
        ' the grid can rebind.
        logger.Info("Request to create new Computer.")

        If access.HasAccess(User, "Computer", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Create) Then

            logger.Debug("Supplied Computer Details: Description={0}, SerialNumber={1}, AssetTag={2}, UUID={3}, MAC={4}.", Computer.Description, Computer.SerialNumber, Computer.AssetTag, Computer.UUID, Computer.MacAddress)

            If ModelState.IsValid Then

                Try
                    logger.Debug("Form validation successful. Adding object to database.")
                    Computer = context.AddComputer(Computer)

                    logger.Debug("Created new computer with ID {0}.", Computer.ID)
                    logger.Debug("Redirecting to Computer Overview.")
                Catch e As RulesException
                    logger.Debug("RulesException from Database ({0}).", e.Message)
                    ' Rule errors are stored in ModelState, and the reloaded list below is still
                    ' returned.
                    e.AddModelStateErrors(ModelState)
                Catch ex As Exception
                    logger.Warn("Unhandled exception. See ELMAH for details.")
                    Throw
                End Try

            End If
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Return View(New GridModel(context.GetComputers(SearchString)))

    End Function

    ''' <summary>Returns view to edit Computer.</summary>
    Function Edit(ByVal ID As Integer) As ActionResult
        logger.Info("Request to get view to edit Computer {0}.", ID)

        ' Opening the editor requires the Write right on this computer.
        If access.HasAccess(User, "Computer", ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write) Then

            'Retrieve computer, redirect to Index if computer doesn't exist
            Dim Computer As ComputerDetailsModel = Nothing
            ' IDs of zero or below are never looked up; like an unknown ID, they lead back to
            ' Index.
            If ID > 0 Then
                Computer = context.GetComputer(ID)
            End If

            If Computer Is Nothing Then
                logger.Warn("Computer with ID {0} does not exist. Returning to Index.", ID)
                Return RedirectToAction("Index")
            End If

            'Return Edit view with computer
            logger.Debug("Found computer. Returning view to edit computer.")
            Return View(Computer)
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")

    End Function

    ''' <summary>Updates an existing Computer.</summary>
    <HttpPost>
    Function Update(ByVal Computer As ComputerDetailsModel, ByVal SaveChanges As String) As ActionResult
        logger.Info("Request to Update Computer {0}.", Computer.ID)

        ' The ID comes from the posted form, so the Write right is checked against the record
        ' actually being changed.
        If access.HasAccess(User, "Computer", Computer.ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write) Then

            ' Cancel skips validation and saving and returns to the Details view of the same
            ' computer.
            If SaveChanges <> MyRes.MDTResources.Cancel Then

                logger.Debug("Supplied Computer Details: Description={0}, SerialNumber={1}, AssetTag={2}, UUID={3}, MAC={4}.", Computer.Description, Computer.SerialNumber, Computer.AssetTag, Computer.UUID, Computer.MacAddress)

                If ModelState.IsValid Then
                    'Update Computer Object and save changes

                    Try
                        logger.Debug("Form validation successful. Updating object in database.")
                        ' The stored record is reloaded rather than saving the posted object
                        ' directly.
                        Dim _Computer = context.GetComputer(Computer.ID)
                        ' If the computer no longer exists, the user is sent back to Index.
                        If _Computer Is Nothing Then Return RedirectToAction("Index")
                        ' The posted form values are applied onto the reloaded record, so
                        ' properties absent from the form keep their stored values. For example,
                        ' if only Description is posted, AssetTag on _Computer stays as it was in
                        ' the database.
                        TryUpdateModel(_Computer)
                        Computer = context.UpdateComputer(_Computer)


                        logger.Debug("Updated computer with ID {0}.", Computer.ID)
                        logger.Debug("Returning list of computers with updated values.")
                        ' A successful update shows the record through Show, whereas a successful
                        ' Create goes to Overview.
                        Return RedirectToAction("Show", New With {.id = Computer.ID})
                    Catch e As RulesException
                        logger.Debug("RulesException from Database ({0}).", e.Message)
                        e.AddModelStateErrors(ModelState)
                    Catch ex As Exception
                        logger.Warn("Unhandled exception. See ELMAH for details.")
                        Throw
                    End Try

                End If
                logger.Debug("Error in supplied computer object. Returning view to correct errors.")
                ' The posted object is redisplayed, so the user sees their own input next to the
                ' ModelState errors.
                Return View("Edit", Computer)
            Else
                Return RedirectToAction("Show", New With {.id = Computer.ID})
            End If

        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")


    End Function

    ''' <summary>Updates an existing Computer.</summary>
    <GridAction, AcceptVerbs(HttpVerbs.Post)>
    Function _Update(ByVal Computer As ComputerDetailsModel, Optional ByVal SearchString As String = "") As ActionResult
        ' Grid update. The posted row goes to UpdateComputer as it is, without the reload and
        ' merge into the stored record that Update performs.
        logger.Info("Request to Update Computer {0}.", Computer.ID)

        If access.HasAccess(User, "Computer", Computer.ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write) Then

            logger.Debug("Supplied Computer Details: Description={0}, SerialNumber={1}, AssetTag={2}, UUID={3}, MAC={4}.", Computer.Description, Computer.SerialNumber, Computer.AssetTag, Computer.UUID, Computer.MacAddress)

            If ModelState.IsValid Then
                'Update Computer Object and save changes

                Try
                    logger.Debug("Form validation successful. Updating object in database.")
                    Computer = context.UpdateComputer(Computer)

                    logger.Debug("Updated computer with ID {0}.", Computer.ID)
                    logger.Debug("Redirecting to Computer Details.")

                Catch e As RulesException
                    logger.Debug("RulesException from Database ({0}).", e.Message)
                    e.AddModelStateErrors(ModelState)
                Catch ex As Exception
                    logger.Warn("Unhandled exception. See ELMAH for details.")
                    Throw
                End Try

            End If

        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        ' Whatever the save outcome, the grid receives the list filtered by SearchString.
        Return View(New GridModel(context.GetComputers(SearchString)))

    End Function

    ''' <summary>Deletes a Computer.</summary>
    ''' <param name="ID">ID of Computer to delete.</param>
    <HttpPost>
    Function Delete(ByVal ID As Integer) As ActionResult
        logger.Info("Request to Delete Computer {0}.", ID)

        ' Deleting requires the Delete right on this ID. After the deletion the user lands on
        ' Index.
        If access.HasAccess(User, "Computer", ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Delete) Then

            logger.Debug("Deleting Computer.")

            'Save changes
            context.DeleteComputer(ID)
            logger.Debug("Deleted Computer from database.")

        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Return RedirectToAction("Index")
    End Function

    ''' <summary>Deletes a Computer.</summary>
    ''' <param name="ID">ID of Computer to delete.</param>
    <GridAction>
    <AcceptVerbs(HttpVerbs.Post)>
    Function _Delete(ByVal ID As Integer, Optional ByVal SearchString As String = "") As ActionResult
        logger.Info("Request to Delete Computer {0}.", ID)

        ' Grid delete. It replies with the remaining computers filtered by SearchString so the
        ' grid can rebind.
        If access.HasAccess(User, "Computer", ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Delete) Then

            logger.Debug("Deleting Computer.")

            'Save changes
            context.DeleteComputer(ID)
            logger.Debug("Deleted Computer from database.")

            Return View(New GridModel(context.GetComputers(SearchString)))
        Else
            logger.Warn("User has no permission to execute requested action")
            ' Without the right, the action returns Nothing, which MVC turns into an empty
            ' response for the grid call instead of a redirect.
            Return Nothing
        End If

    End Function

    ''' <summary>Returns the overview for a given computer.</summary>
    Function Overview(ByVal ID As Integer) As ActionResult
        logger.Info("Requested overview of Computer {0}.", ID)

        'Get AccessLevelSet for supplied Collection and ensure at least read access level and no deny level
        Dim AccessLevelSet = access.GetAccessLevelSet(User, "Computer", ID)

        ' This is the same rule as in Index, written positively: Details must not be None and the
        ' Deny bit must be clear.
        If AccessLevelSet.Details <> AccessService.AccessLevel.None AndAlso
           (AccessLevelSet.Details And AccessService.AccessLevel.Deny) = 0 Then

            'Retrieve computer, redirect to Index if computer doesn't exist
            Dim Computer As ComputerDetailsModel
            Computer = context.GetComputer(ID)
            If Not Computer Is Nothing Then

                ' The model pairs the computer, as Identity, with its access set and the
                ' controller name "Computer" for the Overview view.
                Dim Model As New OverviewModel
                With Model
                    .Identity = Computer
                    .AccessLevelSet = AccessLevelSet
                    .Controller = "Computer"
                End With

                'Return Overview view with identity
                Return View(Model)
            Else
                logger.Warn("Computer with ID {0} does not exist. Returning to Index.", ID)
                Return RedirectToAction("Index")
            End If
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

End Class
