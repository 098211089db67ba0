Imports System.Web.Mvc
Imports System.Web.Mvc.Ajax
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.MDT.Logic
Imports NLog

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Access is checked twice: the Authorize attribute requires a signed-in user, and the admin
    ''' check inside each action is done by AccessService.
    ''' </summary>
    <Authorize()>
    Public Class CustomSettingsController
        Inherits Controller

        '
        ' GET: /Admin/CustomSettings/

        Private Context As SettingsService = New SettingsService()
        Private access As AccessService = New AccessService
        Private logger As Logger = LogManager.GetCurrentClassLogger()

        ''' <summary>
        ''' Only shows the form for a new custom setting; no setting is created here.
        ''' </summary>
        function Index() As ActionResult

            logger.Info("Request to create a new custom setting")
            If (access.UserIsAdmin(User)) Then
                Return View()

            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})

        End Function
        ''' <summary>
        ''' Both Cancel and a finished attempt return the Index view directly rather than
        ''' redirecting, so any model errors or the created name go into that same view. The Try
        ''' wraps the admin check too, so an exception at any point logs the full exception and
        ''' shows a generic error for the name that was entered.
        ''' </summary>
        <AcceptVerbs(HttpVerbs.Post)> _
         Function Create(CustomSetting As String, SaveChanges As String) As ActionResult

            Try
                If (access.UserIsAdmin(User)) Then
                    If (SaveChanges = MyRes.MDTResources.Cancel) Then
                        Return View("Index")

                    Else
                        ' A null or empty name adds an error under the key "Name". The service is
                        ' not called.
                        If String.IsNullOrEmpty(CustomSetting) Then
                            ModelState.AddModelError("Name", "Please enter a name for the Custom Setting!")

                        Else
                            Dim createdSetting As String = Context.CreateCustomSetting(CustomSetting)

                            ' The service's return value decides the outcome. A null or empty
                            ' string counts as failure, and any other value is passed to the view
                            ' as SettingCreated.
                            if String.IsNullOrEmpty(createdSetting) Then
                                ModelState.AddModelError("Error", String.Format("Unable to create custom setting {0} !", CustomSetting))
                            Else
                                ViewData("SettingCreated") = createdSetting
                            End If
                        End If
                        Return View("Index")

                    End If

                End If

                logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})

            Catch ex As Exception
                logger.Error("Error happened while creating the custom setting: " & ex.ToString())
                ModelState.AddModelError("Error", String.Format("Error happened while creating the custom setting {0} !", CustomSetting))
                return View("Index")

            End Try

        End Function

    End Class

End Namespace
