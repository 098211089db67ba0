Imports System.Web.Mvc
Imports NLog
Imports Telerik.Web.Mvc

''' <summary>
''' RoleController implements the CRUD actions for the Role Entity and shows the role hierarchy
''' </summary>
<Authorize>
Public Class RoleController
    Inherits Controller

    ''' <summary>
    ''' Both services are set by the constructors and used by every action: context for the role
    ''' records, access for the rights checks.
    ''' </summary>
    Private context As RoleService
    Private access As AccessService

    Private logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RoleController" /> class.
    ''' </summary>
    Public Sub New()
        ' The default MVC controller factory uses this parameterless constructor, which creates
        ' its own services.
        context = New RoleService
        access = New AccessService
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RoleController" /> class for IoC.
    ''' </summary>
    Public Sub New(RoleService As RoleService, AccessService As AccessService)
        ' Callers that supply both services use this constructor; neither argument is checked for
        ' Nothing.
        context = RoleService
        access = AccessService
    End Sub

#Region "List Actions"

    ''' <summary>
    ''' Renders the Role list page.
    ''' </summary>
    Function Index() As ActionResult
        logger.Info("Request to show list of Roles")
        ' The model carries only the access flags; the rows come from _Index.
        Dim model As New RoleDetailsListModel

        ' Can the user view the details?
        model.AccessLevelSet = access.GetAccessLevelSet(User, "Role", 0)

        ' ID 0 stands for roles in general, here and in the hierarchy, list and create checks. The
        ' And term has no <> 0, so VB turns any non-zero result into True, and a set Deny bit
        ' still denies.
        If model.AccessLevelSet.Details = AccessService.AccessLevel.None OrElse
           (model.AccessLevelSet.Details And AccessService.AccessLevel.Deny) Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Return View(model)
    End Function

    ''' <summary>
    ''' Grid data for the list.
    ''' </summary>
    <GridAction()>
    Function _Index(Optional SearchString As String = "") As ActionResult
        ' Can the user view the details?
        If (access.HasAccess(User, "Role", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Read) = False) Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        ' SearchString defaults to "" and reaches GetRoles as given.
        Dim result = context.GetRoles(SearchString)
        ' The rows go to the Telerik grid as a GridModel, which GridAction serializes for the
        ' grid.
        Return View(New Telerik.Web.Mvc.GridModel(Of RoleDetailsModel)(result))
    End Function

    ''' <summary>
    ''' Renders the role hierarchy: each role with the roles it holds.
    ''' </summary>
    Function Hierarchy() As ActionResult
        logger.Info("Request to show the Role hierarchy")
        ' The hierarchy needs the same Read right on roles in general (ID 0) as _Index.
        If access.HasAccess(User, "Role", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Read) Then
            Dim model As New RoleHierarchyOverviewModel
            model.Roles = context.GetRoleHierarchy()
            Return View(model)
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function
#End Region

#Region "Details Actions"
    ''' <summary>
    ''' Shows the details of the supplied Role
    ''' </summary>
    Function Show(Id As Integer) As ActionResult
        logger.Info("Request to show Details of Role {0}.", Id)
        ' Unlike the list, Show checks the Read right on the requested role's own ID.
        If access.HasAccess(User, "Role", Id, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Read) Then

            Dim Role = context.GetRole(Id)
            If Role IsNot Nothing Then
                ' The flag set of this one role is attached to the model, so the Details view gets
                ' the rights for this role rather than for roles in general.
                Role.AccessLevelSet = access.GetAccessLevelSet(User, "Role", Id)
                Return View("Details", Role)
            End If
            ' When the service returns Nothing for the ID, the user goes back to the list rather
            ' than to an empty page.
            logger.Warn("Role with ID {0} does not exist. Returning to Index.", Id)
            Return RedirectToAction("Index")
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>
    ''' Returns the view to create a new Role
    ''' </summary>
    Function [New]() As ActionResult
        logger.Info("Request to get view to create new Role.")
        ' Creating needs the Create right on roles in general; the Create view starts from an
        ' empty RoleDetailsModel.
        If access.HasAccess(User, "Role", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Create) Then
            Return View("Create", New RoleDetailsModel)
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>
    ''' Adds the supplied new Role to the database
    ''' </summary>
    Function Create(SaveChanges As String) As ActionResult
        ' TryUpdateModel binds the posted form into a fresh model and records failures in
        ' ModelState instead of throwing. It runs before the access check, so binding happens for
        ' every caller.
        Dim Role = New RoleDetailsModel
        TryUpdateModel(Role)

        logger.Info("Request to create new Role.")
        If access.HasAccess(User, "Role", 0, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Create) Then
            ' The Cancel caption of the resources ends the action without saving; any other
            ' SaveChanges value leads to validation and saving.
            If SaveChanges <> MyRes.MDTResources.Cancel Then
                logger.Debug("Supplied Role Details: Role={0}.", Role.Role)
                If ModelState.IsValid Then
                    Try
                        logger.Debug("Form validation successful. Adding object to database.")
                        ' The returned role's ID is used for the Overview redirect.
                        Role = context.AddRole(Role)
                        logger.Debug("Created new Role with ID {0}.", Role.ID)
                        Return RedirectToAction("Overview", New With {.id = Role.ID})
                    Catch rulesException As xVal.ServerSide.RulesException
                        logger.Debug("RulesException from Database ({0}).", rulesException.Message)
                        rulesException.AddModelStateErrors(ModelState)
                    Catch ex As Exception
                        ' Any other exception is logged and rethrown with Throw, which keeps its
                        ' stack trace.
                        logger.Warn("Unhandled exception. See ELMAH for details.")
                        Throw
                    End Try
                End If
                ' Form validation failed. Show the create view and display the errors
                logger.Debug("Error in supplied Role object. Returning view to correct errors.")
                ' View(Role) takes the action's name, Create, so the form comes back with the
                ' bound values and the errors.
                Return View(Role)
            Else
                Return RedirectToAction("Index")
            End If
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function
#End Region

#Region "Edit Actions"
    ''' <summary>
    ''' Gets the Edit View for the selected Role
    ''' </summary>
    Function Edit(ID As Integer) As ActionResult
        logger.Info("Request to get view to edit Role {0}.", ID)

        ' Write is checked on the requested ID before the ID itself is tested.
        If access.HasAccess(User, "Role", ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write) Then
            Dim Role As RoleDetailsModel = Nothing
            ' IDs of 0 or less are never looked up; Role stays Nothing and the user goes to Index.
            If ID > 0 Then
                Role = context.GetRole(ID)
            End If
            If Role Is Nothing Then
                logger.Warn("Role with ID {0} does not exist. Returning to Index.", ID)
                Return RedirectToAction("Index")
            Else
                Return View(Role)
            End If
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function

    ''' <summary>
    ''' Saves any modified values of the updated Role to the database
    ''' </summary>
    <HttpPost()>
    Function Update(SaveChanges As String) As ActionResult
        Dim Role = New RoleDetailsModel
        ' The form is bound first, because the Write check uses the posted ID.
        TryUpdateModel(Role)

        logger.Info("Request to Update Role {0}.", Role.ID)
        If access.HasAccess(User, "Role", Role.ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Write) Then
            ' Cancel skips validation and saving and returns to the role's Show page.
            If SaveChanges <> MyRes.MDTResources.Cancel Then
                logger.Debug("Supplied Role Details: Role={0}.", Role.Role)
                If ModelState.IsValid Then
                    Try
                        logger.Debug("Form validation successful. Updating object in database.")
                        ' The saved role returned by UpdateRole gives the ID for the Show
                        ' redirect.
                        Role = context.UpdateRole(Role)
                        logger.Debug("Updated Role with ID {0}.", Role.ID)
                        Return RedirectToAction("Show", New With {.id = Role.ID})
                    Catch rulesException As xVal.ServerSide.RulesException
                        ' As in Create, rule violations are shown on the form instead of failing
                        ' the request.
                        logger.Debug("RulesException from Database ({0}).", rulesException.Message)
                        rulesException.AddModelStateErrors(ModelState)
                    Catch ex As Exception
                        logger.Warn("Unhandled exception. See ELMAH for details.")
                        Throw
                    End Try
                End If
                logger.Debug("Error in supplied Role object. Returning view to correct errors.")
                ' The view name is given because the action is Update, not Edit.
                Return View("Edit", Role)
            Else
                Return RedirectToAction("Show", New With {.id = Role.ID})
            End If
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function
#End Region

#Region "Delete Actions"
    ''' <summary>
    ''' Deletes the supplied Role from the database
    ''' </summary>
    <HttpPost()>
    Function Delete(ID As Integer) As ActionResult
        logger.Info("Request to Delete Role {0}.", ID)
        ' Deleting needs the Delete right on this role's ID; afterwards the user is sent to the
        ' list.
        If access.HasAccess(User, "Role", ID, AccessService.ConfigurationType.Details, AccessService.AccessLevel.Delete) Then
            logger.Debug("Deleting Role.")
            context.DeleteRole(ID)
            logger.Debug("Deleted Role from database.")
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
        Return RedirectToAction("Index")
    End Function
#End Region

#Region "Overview Action"
    ''' <summary>
    ''' Renders the Overview of the selected Role
    ''' </summary>
    Function Overview(ID As Integer) As ActionResult
        ' Create sends the user here after adding a role.
        logger.Info("Requested overview of Role {0}.", ID)
        ' The flag set is fetched instead of using HasAccess, because the same set goes into the
        ' model. The gate matches Index: some Details flag must be set and the Deny bit must not
        ' be.
        Dim AccessLevelSet = access.GetAccessLevelSet(User, "Role", ID)
        If AccessLevelSet.Details <> AccessService.AccessLevel.None AndAlso
           (AccessLevelSet.Details And AccessService.AccessLevel.Deny) = 0 Then

            Dim Role = context.GetRole(ID)
            If Role IsNot Nothing Then
                ' The OverviewModel gets the role as Identity, its flags and the name of this
                ' controller, "Role".
                Dim model = New OverviewModel
                model.Identity = Role
                model.AccessLevelSet = AccessLevelSet
                model.Controller = "Role"

                Return View(model)
            End If
            logger.Warn("Role with ID {0} does not exist. Returning to Index.", ID)
            Return RedirectToAction("Index")
        End If

        logger.Warn("User has no permission to execute requested action")
        Return RedirectToAction("NoAccess", "Home")
    End Function
#End Region

End Class
