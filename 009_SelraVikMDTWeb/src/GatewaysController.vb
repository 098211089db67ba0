' Manages the default gateway entries of one identity, where the identity is given by a type
' string and an ID and each entry is addressed by its gateway text. Each action checks the
' Gateways area of the user's rights for that identity through AccessService, then calls
' Settings_GatewayService with the identity ID. Changes end with a redirect to the route named
' "Gateways", so the list partial view is rebuilt after every change. Editing takes two steps:
' Edit sends the current value as both OldDefaultGateway and DefaultGateway, and Update uses the
' old value to find the entry it replaces.
Imports System.Web.Mvc
Imports SelraVik.MDT.Model

<Authorize>
Public Class GatewaysController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Gateway data service. Each of its calls here receives only IdentityID, never IdentityType.
    ''' </summary>
    Private Context As Settings_GatewayService
    Private access As AccessService

    Private logger As NLog.Logger

    Public Sub New()
        Me.logger = NLog.LogManager.GetCurrentClassLogger()

        Me.Context = New Settings_GatewayService
        Me.access = New AccessService()
    End Sub

    ''' <summary>Returns view for list of Gateways.</summary>
    Function Index(ByVal IdentityType As String,
                   ByVal IdentityID As Integer) As ActionResult

        logger.Info("Request to show list of Gateways for Identity {0} ({1}).", IdentityType, IdentityID)

        Dim AccessLevelSet As AccessLevelSet
        AccessLevelSet = access.GetAccessLevelSet(User, IdentityType, IdentityID)

        ' Refused when Gateways is None or carries the Deny bit. The And is evaluated before
        ' OrElse, as in ComputerController.Index.
        If AccessLevelSet.Gateways = AccessService.AccessLevel.None OrElse
                 AccessLevelSet.Gateways And AccessService.AccessLevel.Deny Then

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")

        Else

            'Create and populate list model
            Dim List As New Settings_GatwayListModel
            With List
                .IdentityType = IdentityType
                .IdentityID = IdentityID
                .ElementType = "Gateways"
                ' The list is fetched by IdentityID alone.
                .Gateways = Context.GetList(IdentityID).ToList
                ' Each flag is set from a masked bit, which is nonzero only when that right is in
                ' the set. For example, a set holding Read and Write enables Modify but not Add or
                ' Delete.
                .Add = AccessLevelSet.Gateways And AccessService.AccessLevel.Create
                .Modify = AccessLevelSet.Gateways And AccessService.AccessLevel.Write
                .Delete = AccessLevelSet.Gateways And AccessService.AccessLevel.Delete
            End With

            'Return Index view with list of Gateways
            Return PartialView(List)
        End If

    End Function

    ''' <summary>Returns view for Gateways entry.</summary>
    Function Show(ByVal IdentityType As String,
                  ByVal IdentityID As Integer,
                  ByVal DefaultGateway As String) As ActionResult
        logger.Info("Request to show Gateway entry ""{0}"" for Identity {1} ({2}).", DefaultGateway, IdentityType, IdentityID)

        ' The gateway text itself serves as the key, passed together with IdentityID, to look up
        ' the single entry.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Gateways, AccessService.AccessLevel.Read) Then

            'Retrieve gateway entry
            Dim setting = Context.Get(IdentityID, DefaultGateway)

            'Return view with gateway entry
            Return PartialView(setting)
        Else

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
    End Function

    ''' <summary>Returns view to create new Gateways.</summary>
    Function [New]() As ActionResult
        ' Returns Nothing, which MVC turns into an empty response. Entries are added through
        ' Create, which UpdateSequence also calls.
        Return Nothing
    End Function

    ''' <summary>Adds a new item to a Gateways.</summary>
    <HttpPost()>
    Function Create(ByVal IdentityType As String,
                    ByVal IdentityID As Integer,
                    ByVal NewGateway As String) As ActionResult
        logger.Info("Request to add new Gateway ""{0}"" to list of Gateways for Identity {1} ({2}).", NewGateway, IdentityType, IdentityID)

        ' The Create right is required. An empty NewGateway is skipped without any error, and the
        ' user still returns to the list.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Gateways, AccessService.AccessLevel.Create) Then

            'Create new item
            If NewGateway <> "" Then
                Context.Add(IdentityID, NewGateway)
            End If

            'Redirect to list
            Return RedirectToRoute("Gateways", New With {.IdentityType = IdentityType,
                                                         .IdentityID = IdentityID})

        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")

        End If
    End Function

    ''' <summary>Returns view to edit setting.</summary>
    Function Edit(ByVal IdentityType As String,
                  ByVal IdentityID As Integer,
                  ByVal DefaultGateway As String) As ActionResult

        ' The Write right is required to open the editor.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Gateways, AccessService.AccessLevel.Write) Then

            'Get setting
            Dim dns = Context.Get(IdentityID, DefaultGateway)

            'Create view model and return view
            Dim form As New Settings_GatewayFormModel
            ' The current value is copied into both fields, so after the user changes
            ' DefaultGateway the form still carries the original value that Update needs to locate
            ' the entry.
            With form
                .ID = dns.ID
                .OldDefaultGateway = dns.DefaultGateway
                .DefaultGateway = dns.DefaultGateway
            End With

            Return PartialView(form)
        Else
            'No permission -> redirect to Error page
            Return RedirectToAction("NoAccess", "Home")
        End If
    End Function

    ''' <summary>Updates a Gateways.</summary>
    <HttpPost>
    Function Update(ByVal IdentityType As String,
                    ByVal IdentityID As Integer,
                    ByVal OldDefaultGateway As String,
                    ByVal DefaultGateway As String,
                    ByVal SaveChanges As String) As ActionResult

        ' Cancel is tested before any permission check, so a cancelled edit only redirects to the
        ' list and logs nothing.
        If SaveChanges <> MyRes.MDTResources.Cancel Then

            'Save changes
            logger.Info("Request to update Gateway ""{0}"" from list of Gateways for Identity {1} ({2}) to value ""{3}"".", OldDefaultGateway, IdentityType, IdentityID, DefaultGateway)
            If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Gateways, AccessService.AccessLevel.Write) Then

                ' If(DefaultGateway, "") maps Nothing to an empty string, so a missing or blank
                ' new value skips the edit and falls through to the list redirect, leaving the
                ' entry unchanged.
                If If(DefaultGateway, "") <> "" Then
                    ' Context.Edit replaces the entry found by OldDefaultGateway with the new
                    ' value. A failure is logged with the full exception text and then rethrown.
                    Try
                        'Save changes
                        Context.Edit(IdentityID, OldDefaultGateway, DefaultGateway)

                        'Redirect to list
                        Return RedirectToRoute("Gateways", New With {.IdentityType = IdentityType,
                                                                     .IdentityID = IdentityID})
                    Catch ex As Exception
                        logger.Error("Failed to update Gateway ""{0}"" for Identity {1} ({2}): {3}", OldDefaultGateway, IdentityType, IdentityID, ex.ToString())
                        Throw
                    End Try
                End If

            Else
                'No permission -> redirect to Error page
                Return RedirectToAction("NoAccess", "Home")

            End If
        End If

        'Redirect to list
        Return RedirectToRoute("Gateways", New With {.IdentityType = IdentityType,
                                                     .IdentityID = IdentityID})
    End Function

    ''' <summary>Updates a Gateways.</summary>
    <HttpPost>
    Function UpdateSequence(ByVal IdentityType As String,
                            ByVal IdentityID As Integer,
                            Gateways As FormCollection,
                            ByVal EditSequence As String,
                            ByVal NewGateway As String) As ActionResult

        'Get the appropriate access level for this user
        Dim AccessLevelSet = access.GetAccessLevelSet(User, IdentityType, IdentityID)
        ' Any Gateways right without Deny is enough to get past this point. The posted fields then
        ' decide what happens next.
        If AccessLevelSet.Gateways <> AccessService.AccessLevel.None AndAlso
           (AccessLevelSet.Gateways And AccessService.AccessLevel.Deny) = 0 Then

            'Create new Gateways if maintained
            If NewGateway <> "" AndAlso EditSequence <> MyRes.MDTResources.Cancel Then
                ' A non-empty NewGateway with a non-Cancel EditSequence is handed to Create, which
                ' checks the Create right itself.
                Return Create(IdentityType, IdentityID, NewGateway)
            Else

                'If in edit mode and changes shall be saved manually check if user is allowed to write changes to database.
                If EditSequence = MyRes.MDTResources.Save Then
                    ' When EditSequence equals the localized Save text, the Write bit is required.
                    ' If it is present, execution continues to the list redirect; otherwise the
                    ' user goes to NoAccess.
                    If AccessLevelSet.Gateways And AccessService.AccessLevel.Write Then

                    Else
                        logger.Warn("User has no permission to execute requested action")
                        Return RedirectToAction("NoAccess", "Home")
                    End If

                End If
            End If
        Else

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        'Redirect to list
        Return RedirectToRoute("Gateways", New With {.IdentityType = IdentityType,
                                                     .IdentityID = IdentityID})
    End Function

    ''' <summary>Deletes a Gateways entry.</summary>
    <HttpPost>
    Function Delete(ByVal IdentityType As String,
                    ByVal IdentityID As Integer,
                    ByVal DefaultGateway As String) As ActionResult

        logger.Info("Request to delete Default Gateway ""{0}"" from list of Gateways for Identity {1} ({2}).", DefaultGateway, IdentityType, IdentityID)
        ' The Delete right is required. The entry is removed by its gateway text, and the list is
        ' shown again.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Gateways, AccessService.AccessLevel.Delete) Then

            'Delete Gateways
            Context.Delete(IdentityID, DefaultGateway)
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        'Redirect to list
        Return RedirectToRoute("Gateways", New With {.IdentityType = IdentityType,
                                                     .IdentityID = IdentityID})
    End Function

End Class
