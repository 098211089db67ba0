Imports System.Web.Mvc
Imports NLog
Imports SelraVik.MDT.Web.MyRes

''' <summary>
''' The roles of one identity, given by IdentityType and IdentityID; every action checks the Roles
''' rights of that identity. New roles are chosen from the roles the identity does not have yet.
''' </summary>
<Authorize()> _
Public Class RolesController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Settings_RoleService holds the identity's role list and, through GetAvailable, the roles it
    ''' may still get.
    ''' </summary>
    Private Context As Settings_RoleService
    Private access As AccessService
    Private logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' This is the only constructor; it creates both services itself.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Context = New Settings_RoleService()
        access = New AccessService()
    End Sub

    ' GET: /Roles/<IdentityType>/<IdentityID>
    Function Index(ByVal IdentityType As String, ByVal IdentityID As Integer) As ActionResult
        logger.Info("Request to show list of Roles for Identity {0} ({1}).", IdentityType, IdentityID)

        ' The whole flag set is fetched because it also decides the Add, Modify and Delete flags
        ' below.
        Dim accessLevel As AccessLevelSet = access.GetAccessLevelSet(User, IdentityType, IdentityID)
        ' Any Roles flag opens the list unless the Deny bit is set.
        If ((accessLevel.Roles = AccessService.AccessLevel.None) OrElse ((accessLevel.Roles And AccessService.AccessLevel.Deny) <> 0)) Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Dim model As New Settings_RoleListModel
        model.IdentityType = IdentityType
        model.IdentityID = IdentityID
        model.ElementType = "Roles"
        model.Elements = Context.GetList(IdentityType, IdentityID).ToList
        ' GetAvailable is read on every Index call, so the offered roles follow the current list.
        model.AvailableRoles = Context.GetAvailable(IdentityType, IdentityID)

        ' These flags only shape the view. Each action checks access again.
        model.Add = ((accessLevel.Roles And AccessService.AccessLevel.Create) <> 0)
        model.Modify = ((accessLevel.Roles And AccessService.AccessLevel.Write) <> 0)
        model.Delete = ((accessLevel.Roles And AccessService.AccessLevel.Delete) <> 0)

        Return PartialView(model)
    End Function

    Function Show(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As ActionResult
        logger.Info("Request to show Role entry ""{0}"" for Identity {1} ({2}).", Sequence, IdentityType, IdentityID)

        ' Show needs the Read bit on Roles, a stricter test than the gate of Index.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Roles, AccessService.AccessLevel.Read) Then
            Return PartialView(Context.Get(IdentityType, IdentityID, Sequence))
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
    End Function

    <HttpPost()> _
    Function Create(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Role As String) As ActionResult
        logger.Info("Request to add new Role ""{0}"" to list of Roles for Identity {1} ({2}).", Role, IdentityType, IdentityID)

        ' Only the Create bit is needed. A Nothing Role compares equal to "" in VB, so nothing is
        ' added, but the list still comes back.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Roles, AccessService.AccessLevel.Create) Then
            If (Role <> "") Then
                Context.Add(IdentityType, IdentityID, Role)
            End If
            Return RedirectToRoute("Roles", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If
    End Function

    ''' <summary>
    ''' The form offers the roles the identity does not have yet in place of the one at Sequence.
    ''' </summary>
    Function Edit(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As ActionResult
        ' Write is needed to open the form. The current value goes into both OldRole and Role, and
        ' AvailableRoles is loaded as in Index.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Roles, AccessService.AccessLevel.Write) Then
            Dim Role As Settings_RoleModel = Context.Get(IdentityType, IdentityID, Sequence)
            Dim model As New Settings_RoleFormModel

            model.ID = Role.ID
            model.Type = Role.Type
            model.Sequence = Role.Sequence
            model.OldRole = Role.Value
            model.Role = Role.Value
            model.AvailableRoles = Context.GetAvailable(IdentityType, IdentityID)

            Return PartialView(model)
        Else
            Return RedirectToAction("NoAccess", "Home")
        End If
    End Function

    <HttpPost()> _
    Function Update(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Role As String, ByVal SaveChanges As String) As ActionResult
        ' Cancel skips the access check and the save and returns to the list.
        If SaveChanges <> MDTResources.Cancel Then
            logger.Info("Request to update Role at sequence position ""{0}"" from list of Roles for Identity {1} ({2}) to value ""{3}"".", Sequence, IdentityType, IdentityID, Role)

            If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Roles, AccessService.AccessLevel.Write) Then
                ' If(Role, "") turns a missing Role into "", so a missing or blank value leaves
                ' the entry as it was.
                If (If(Role, "") <> "") Then
                    Context.Edit(IdentityType, IdentityID, Sequence, Role)
                End If
            Else
                Return RedirectToAction("NoAccess", "Home")
            End If
        End If

        Return RedirectToRoute("Roles", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
    End Function

    <HttpPost()> _
    Public Function UpdateSequence(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Roles As FormCollection, ByVal EditSequence As String, ByVal NewRole As String) As ActionResult
        Dim accessLevel As AccessLevelSet = access.GetAccessLevelSet(User, IdentityType, IdentityID)

        ' This is the same gate as in Index; the Create and Write bits are tested later for their
        ' own branches.
        If ((accessLevel.Roles = AccessService.AccessLevel.None) OrElse ((accessLevel.Roles And AccessService.AccessLevel.Deny) <> 0)) Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        ' A chosen new role wins over reordering, as in the other lists.
        If (NewRole <> "") AndAlso (EditSequence <> MDTResources.Cancel) Then
            ' Create checks the Create bit itself, so Write alone cannot add a role here.
            Return Create(IdentityType, IdentityID, NewRole)
        End If

        ' Only the Save caption reorders; Cancel or any other value ends at the redirect below
        ' without changes.
        If (EditSequence = MDTResources.Save) Then
            If ((accessLevel.Roles And AccessService.AccessLevel.Write) <> 0) Then
                ' The posted order of the "Elements" fields is the new order.
                Dim newElements As New List(Of Settings_RoleModel)
                ' Keys(i) and Roles(i) use the same index, so each value stays with its key.
                ' Sequence counts every posted key: a first key without "Elements" followed by two
                ' keys with it gives sequences 2 and 3. Type is the first character of
                ' IdentityType.
                For i As Integer = 0 To Roles.AllKeys.Count - 1
                    If Roles.Keys(i).Contains("Elements") Then
                        newElements.Add(New Settings_RoleModel With {.ID = IdentityID, .Type = Left(IdentityType, 1), .Sequence = i + 1, .Value = Roles(i)})
                    End If
                Next
                ' The rebuilt list goes to the service in one call, in posted order.
                Context.EditSequence(IdentityType, IdentityID, newElements)
            Else
                logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home")
            End If
        End If

        Return RedirectToRoute("Roles", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
    End Function

    <HttpPost()> _
    Function Delete(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As ActionResult
        logger.Info("Request to delete Role at sequence position ""{0}"" from list of Roles for Identity {1} ({2}).", Sequence, IdentityType, IdentityID)

        ' Deleting needs the Delete bit; afterwards the list is shown again.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Roles, AccessService.AccessLevel.Delete) Then
            Context.Delete(IdentityType, IdentityID, Sequence)
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Return RedirectToRoute("Roles", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
    End Function

End Class
