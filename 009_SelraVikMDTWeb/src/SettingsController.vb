Imports NLog
Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Web.MyRes

''' <summary>
''' The settings of one identity, given by IdentityType and IdentityID, a group at a time: the
''' group's categories in order, each with its settings. Every action checks the Settings rights of
''' that identity; an access role that names a group limits the page to that group.
''' </summary>
<Authorize()> _
Public Class SettingsController
    Inherits System.Web.Mvc.Controller

    Private Context As New Settings_Service
    Private access As AccessService = New AccessService
    Private logger As Logger = LogManager.GetCurrentClassLogger()

    ' GET: /Settings/<IdentityType>/<IdentityID>?GroupID=<ID>
    Function Index(ByVal IdentityType As String, ByVal IdentityID As Integer, Optional ByVal GroupID As Integer = 0) As ActionResult
        logger.Info("Request to show Settings of group {0} for Identity {1} ({2}).", GroupID, IdentityType, IdentityID)

        Dim identityAccess = access.GetAccessLevelSet(User, IdentityType, IdentityID)
        If identityAccess.Settings = AccessService.AccessLevel.None OrElse (identityAccess.Settings And AccessService.AccessLevel.Deny) <> 0 Then
            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home")
        End If

        ' Without a group of the access roles every group may be chosen; the first is shown first.
        Dim groups = Context.GetGroups().Where(Function(g) identityAccess.GroupID <= 0 OrElse g.ID = identityAccess.GroupID).ToList
        If Not groups.Any(Function(g) g.ID = GroupID) Then
            GroupID = If(groups.Count > 0, groups(0).ID, 0)
        End If
        ViewBag.Groups = New SelectList(groups, "ID", "Name", GroupID)

        Dim model As New SettingsModel
        model.Settings = Context.GetSettings(IdentityType, IdentityID)
        model.Group = Context.GetGroup(GroupID)
        model.AccessLevelSet = identityAccess

        Return PartialView(model)
    End Function

    ''' <summary>
    ''' Saves the posted values of the group's settings; a list setting's chosen entries are joined
    ''' with ";".
    ''' </summary>
    <HttpPost()> _
    Function Update(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal GroupID As Integer, ByVal Values As FormCollection, ByVal SaveChanges As String) As ActionResult
        If SaveChanges <> MDTResources.Cancel Then
            logger.Info("Request to update Settings of group {0} for Identity {1} ({2}).", GroupID, IdentityType, IdentityID)

            Dim identityAccess = access.GetAccessLevelSet(User, IdentityType, IdentityID)
            If (identityAccess.Settings And AccessService.AccessLevel.Write) = 0 OrElse (identityAccess.Settings And AccessService.AccessLevel.Deny) <> 0 OrElse
                (identityAccess.GroupID > 0 AndAlso identityAccess.GroupID <> GroupID) Then
                logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home")
            End If

            Dim group = Context.GetGroup(GroupID)
            If group IsNot Nothing Then
                Dim settings As New List(Of SimpleSetting)
                For Each link As Categories_Groups In group.Categories_Groups
                    For Each setting As Settings_Category In link.Category.Settings_Categories
                        Dim posted = Values.GetValues(setting.Column_Name)
                        If posted IsNot Nothing Then
                            settings.Add(New SimpleSetting With {.Name = setting.Column_Name, .Value = String.Join(";", posted.Where(Function(v) v <> ""))})
                        End If
                    Next
                Next
                Context.Edit(IdentityType, IdentityID, settings)
            End If
        End If

        Return RedirectToRoute("Settings", New With {.IdentityType = IdentityType, .IdentityID = IdentityID, .GroupID = GroupID})
    End Function

End Class
