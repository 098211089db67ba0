' Serves the per-identity list of administrator entries as partial views, and handles the form
' posts that add, edit, reorder or delete them. Entries are addressed by their Sequence position
' within an identity. Every action checks the user's Administrators rights through AccessService
' before calling Settings_AdministratorService. Changes end with a redirect to the
' "Administrators" route, so the list is rebuilt. UpdateSequence rebuilds the whole ordered list
' from the posted form fields and hands it to the service in one call.
Imports SelraVik.MDT.Web.Model
Imports System.Web.Mvc
Imports NLog
Imports SelraVik.MDT.Web.MyRes

<Authorize()> _
Public Class AdministratorsController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Context stores the administrator entries for an identity, keyed by identity type, identity
    ''' ID and sequence position.
    ''' </summary>
    Private Context As Settings_AdministratorService
    Private access As AccessService
    Private logger As Logger = LogManager.GetCurrentClassLogger()

    Public Sub New()
        MyBase.New()
        Context = New Settings_AdministratorService()

        access = New AccessService()

    End Sub

    Function Index(ByVal IdentityType As String, ByVal IdentityID As Integer) As ActionResult

        logger.Info("Request to show list of Administrators for Identity {0} ({1}).", IdentityType, IdentityID)

        Dim accessLevel As AccessLevelSet = access.GetAccessLevelSet(User, IdentityType, IdentityID)

        ' The view is refused when there are no Administrators rights at all, or when the Deny bit
        ' is set among them.
        If ((accessLevel.Administrators = AccessService.AccessLevel.None) OrElse ((accessLevel.Administrators And AccessService.AccessLevel.Deny) <> 0)) Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Dim model As New Settings_ElementListModel

        model.IdentityType = IdentityType
        model.IdentityID = IdentityID
        model.ElementType = "Administrators"
        model.Elements = Context.GetList(IdentityType, IdentityID).ToList

        ' Each switch tests one bit of the Administrators flags; for example, rights holding Write
        ' only give Modify true and both Add and Delete false.
        model.Add = ((accessLevel.Administrators And AccessService.AccessLevel.Create) <> 0)
        model.Modify = ((accessLevel.Administrators And AccessService.AccessLevel.Write) <> 0)
        model.Delete = ((accessLevel.Administrators And AccessService.AccessLevel.Delete) <> 0)

        Return PartialView(model)

    End Function

    Function Show(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As ActionResult

        logger.Info("Request to show Administrator entry ""{0}"" for Identity {1} ({2}).", Sequence, IdentityType, IdentityID)

        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Administrators, AccessService.AccessLevel.Read) Then

            ' Show and Edit locate an entry by its Sequence position, not by its value.
            Dim Model As Settings_AdministratorModel = Context.Get(IdentityType, IdentityID, Sequence)

            Return PartialView(Model)

        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

    End Function

    Function [New]() As ActionResult

    End Function

    <HttpPost()> _
    Function Create(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Administrator As String) As ActionResult

        logger.Info("Request to add new Administrator ""{0}"" to list of Administrators for Identity {1} ({2}).", Administrator, IdentityType, IdentityID)

        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Administrators, AccessService.AccessLevel.Create) Then

            ' An empty value is ignored without error, and the user still returns to the list.
            If (Administrator <> "") Then
                Context.Add(IdentityType, IdentityID, Administrator)
            End If

            Return RedirectToRoute("Administrators", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

    End Function

    Function Edit(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As ActionResult

        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Administrators, AccessService.AccessLevel.Write) Then
            Dim Admin As Settings_AdministratorModel = Context.Get(IdentityType, IdentityID, Sequence)
            Dim model As New Settings_AdministratorFormModel

            model.ID = Admin.ID
            model.Type = Admin.Type
            model.Sequence = Admin.Sequence
            ' OldAdministrator keeps the value as loaded, next to the editable Administrator
            ' field.
            model.OldAdministrator = Admin.Value
            model.Administrator = Admin.Value

            Return PartialView(model)
        Else
            Return RedirectToAction("NoAccess", "Home")
        End If

    End Function

    <HttpPost()> _
    Function Update(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Administrator As String, ByVal SaveChanges As String) As ActionResult

        ' A Cancel press skips the access check and every change, and goes straight to the final
        ' redirect.
        If SaveChanges <> MDTResources.Cancel Then

            logger.Info("Request to update Administrator at sequence position ""{0}"" from list of Administrators for Identity {1} ({2}) to value ""{3}"".", Sequence, IdentityType, IdentityID, Administrator)

            If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Administrators, AccessService.AccessLevel.Write) Then

                ' A missing value is treated as empty, and an empty value leaves the entry
                ' unchanged.
                If (If(Administrator, "") <> "") Then
                    Try
                        Context.Edit(IdentityType, IdentityID, Sequence, Administrator)

                        Return RedirectToRoute("Administrators", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})

                    Catch ex As Exception
                        ' The failure is logged with its full exception text before being passed
                        ' on to the caller.
                        logger.Error("Failed to update Administrator at sequence position ""{0}"" for Identity {1} ({2}): {3}", Sequence, IdentityType, IdentityID, ex.ToString())
                        Throw
                    End Try
                End If
            Else
                Return RedirectToAction("NoAccess", "Home")
            End If
        End If

        Return RedirectToRoute("Administrators", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})

    End Function

    <HttpPost()> _
    Public Function UpdateSequence(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Administrators As FormCollection, ByVal EditSequence As String, ByVal NewAdministrator As String) As ActionResult

        Dim accessLevel As AccessLevelSet = access.GetAccessLevelSet(User, IdentityType, IdentityID)

        ' Any Administrators right without the Deny bit is enough to get this far; Save also needs
        ' Write below.
        If ((accessLevel.Administrators <> AccessService.AccessLevel.None) AndAlso ((accessLevel.Administrators And AccessService.AccessLevel.Deny) = 0)) Then

            ' Cancel is matched here against the resource string, as is Save below.
            If (NewAdministrator <> "") AndAlso (EditSequence <> MDTResources.Cancel) Then
                ' A non-empty NewAdministrator with any button other than Cancel is handled as an
                ' add, and Create checks the Create right on its own.
                Return Create(IdentityType, IdentityID, NewAdministrator)
            End If

            If (EditSequence = MDTResources.Save) Then

                If ((accessLevel.Administrators And AccessService.AccessLevel.Write) <> 0) Then

                    Dim newElements As List(Of Settings_AdministratorModel) = New List(Of Settings_AdministratorModel)

                    ' Sequence numbers come from each key's position among all posted keys, plus
                    ' one. For example, if the keys are "Elements[0]" then "Elements[1]", the
                    ' entries get sequences 1 and 2. Any key containing "Elements" anywhere in its
                    ' name is included.
                    For i As Integer = 0 To Administrators.AllKeys.Count - 1
                        If Administrators.Keys(i).Contains("Elements") Then
                            newElements.Add(New Settings_AdministratorModel With {
                                            .ID = IdentityID,
                                            .Type = Left(IdentityType, 1),
                                            .Sequence = i + 1,
                                            .Value = Administrators(i)
                                            })
                        End If
                    Next

                    Try
                        ' The whole rebuilt list goes to the service in one call, so the order of
                        ' newElements becomes the new stored order.
                        Context.EditSequence(IdentityType, IdentityID, newElements)
                    Catch ex As xVal.ServerSide.RulesException
                    Catch ex As Exception
                        Throw ex
                    End Try
                Else
                    logger.Warn("User has no permission to execute requested action")
                    Return RedirectToAction("NoAccess", "Home")
                End If
            End If
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Return RedirectToRoute("Administrators", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})
    End Function

    <HttpPost()> _
    Function Delete(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As ActionResult

        logger.Info("Request to delete Administrator at sequence position ""{0}"" from list of Administrators for Identity {1} ({2}).", Sequence, IdentityType, IdentityID)

        ' Deleting needs the Delete bit; on success the list is shown again through the redirect
        ' at the end.
        If access.HasAccess(User, IdentityType, IdentityID, AccessService.ConfigurationType.Administrators, AccessService.AccessLevel.Delete) Then
            Context.Delete(IdentityType, IdentityID, Sequence)
        Else
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        Return RedirectToRoute("Administrators", New With {.IdentityType = IdentityType, .IdentityID = IdentityID})

    End Function

End Class
