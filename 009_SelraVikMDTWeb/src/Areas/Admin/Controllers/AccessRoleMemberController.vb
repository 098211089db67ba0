Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Services
Imports SelraVik.MDT.Web.Areas
Imports NLog
Imports System.Web
Imports System.Web.Mvc
Imports Telerik.Web.Mvc


Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Access role membership is managed from two sides: per role (Index/_Index) and per user
    ''' (IndexUser/_IndexUser). Every action checks admin rights before touching data.
    ''' </summary>
    <Authorize()>
    Public Class AccessRoleMemberController
        Inherits System.Web.Mvc.Controller


        Private _logger As Logger = LogManager.GetCurrentClassLogger()
        ''' <summary>
        ''' The member and access services are created at field initialisation and the role service
        ''' in the constructor; no constructor accepts replacements.
        ''' </summary>
        Private Context As New AccessRoleMemberService
        Private access As New AccessService
        Private AccessRoleService As AccessRoleService

        Sub New()
            MyBase.new()

            Me.AccessRoleService = New AccessRoleService

        End Sub

        ''' <summary>
        ''' ID is an access role ID. The role details become the page model, and the member rows
        ''' load separately through _Index.
        ''' </summary>
        Function Index(ByVal ID As Integer) As ActionResult
            _logger.Info("Request to show list of AccessRoleMembers")

            If access.UserIsAdmin(User) = True Then
                Dim model As AccessRoleDetailsModel


                model = Me.AccessRoleService.GetAccessRole(ID)

                Return View(model)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

        ''' <summary>
        ''' This returns the members of role ID, narrowed by SearchString, which defaults to an
        ''' empty string when the grid sends none.
        ''' </summary>
        <GridAction()> _
        Public Function _Index(ByVal ID As Integer, Optional ByVal SearchString As String = "") As ActionResult
            If access.UserIsAdmin(User) = True Then
                Dim members As IQueryable(Of AccessRoleMemberDetailsModel)

                members = Context.GetAccessRoleMembersByAccessRole(ID, SearchString)

                Return View(New GridModel(Of AccessRoleMemberDetailsModel)(members))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

        ''' <summary>
        ''' The user ID is stored in ViewData for the view; the rows for this page come from
        ''' _IndexUser.
        ''' </summary>
        Function IndexUser(ByVal ID As Integer) As ActionResult
            If access.UserIsAdmin(User) = True Then
                ViewData("UserID") = ID
                Return View()
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

        ''' <summary>
        ''' Unlike _Index, this grid endpoint answers only POST requests.
        ''' </summary>
        <HttpPost()> _
        <GridAction()> _
        Public Function _IndexUser(ByVal ID As Integer, Optional ByVal SearchString As String = "") As ActionResult
            If access.UserIsAdmin(User) = True Then
                Dim members As IQueryable(Of AccessRoleMemberDetailsModel)

                members = Context.GetAccessRoleMembersByUser(ID, SearchString)

                Return View(New GridModel(Of AccessRoleMemberDetailsModel)(members))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

        ''' <summary>
        ''' The optional UserID and AccessRoleID tell which grid asked for the delete, so the reply
        ''' holds that grid's list. Example: UserID=7 returns GetAccessRoleMembersByUser(7,
        ''' SearchString); UserID=0 and AccessRoleID=3 returns role 3's members.
        ''' </summary>
        <AcceptVerbs(HttpVerbs.Post)> _
<GridAction()> _
        Function _Delete(ByVal ID As Integer, Optional ByVal UserID As Integer = 0, Optional ByVal AccessRoleID As Integer = 0, Optional ByVal SearchString As String = "") As ActionResult
            _logger.Info("Request to Delete AccessRoleMember {0}.", ID)

            If access.UserIsAdmin(User) = True Then
                Dim MemberAccessRoleID As Integer

                _logger.Debug("Deleting AccessRoleMember.")
                ' The member's role must be read before the delete, while the record still exists.
                ' It is the list returned when neither optional ID is sent.
                MemberAccessRoleID = Context.GetAccessRoleMember(ID).AccessRoleID
                Context.DeleteAccessRoleMember(ID)
                _logger.Debug("Deleted AccessRoleMember from database.")

                'Shortcut...
                If UserID > 0 Then
                    ' UserID wins when both optional IDs are positive.
                    Return View(New GridModel(Of AccessRoleMemberDetailsModel)(Context.GetAccessRoleMembersByUser(UserID, SearchString)))
                ElseIf AccessRoleID > 0 Then
                    Return View(New GridModel(Of AccessRoleMemberDetailsModel)(Context.GetAccessRoleMembersByAccessRole(AccessRoleID, SearchString)))
                Else
                    ' Both optional IDs are 0, their defaults, so the deleted member's own role is
                    ' reloaded.
                    Return View(New GridModel(Of AccessRoleMemberDetailsModel)(Context.GetAccessRoleMembersByAccessRole(MemberAccessRoleID, SearchString)))
                End If
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' The GET form lists role ID; the matching POST receives the user's selections.
        ''' </summary>
        Function AssignUsers(ByVal ID As Integer) As ActionResult
            _logger.Info("Request to show view to Assign Users to AccessRole {0}.", ID)

            If access.UserIsAdmin(User) = True Then
                Dim model As AccessRoleDetailsModel


                model = Me.AccessRoleService.GetAccessRole(ID)

                Return View(model)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

        ''' <summary>
        ''' The selections arrive from checked boxes and go straight to the service. The reply is
        ''' JSON holding a redirect URL, not an HTTP redirect, so client script must navigate to it.
        ''' </summary>
        <HttpPost()> _
        Function AssignUsers(ByVal ID As Integer, ByVal checkedUsers() As String, ByVal checkedEntities() As String) As ActionResult
            _logger.Info("Request to assign supplied Users to AccessRole {0}.", ID)

            If access.UserIsAdmin(User) = True Then
                Context.AssignUsers(ID, checkedUsers, checkedEntities)
            Else
                _logger.Warn("User has no permission to execute requested action")
                ' A refusal is also sent as a JSON redirect, so the same client handler can follow
                ' it.
                Return Json(New With {.redirect = Url.Action("NoAccess", "Home", New With {.area = ""})})
            End If

            ' On success the client is sent to the member list of the same role in the Admin area.
            Return Json(New With {.redirect = Url.Action("Index", "AccessRoleMember", New With {.ID = ID, .area = "Admin"})})

        End Function


    End Class
End Namespace
