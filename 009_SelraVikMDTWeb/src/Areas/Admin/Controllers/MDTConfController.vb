Imports SelraVik.MDT.Logic
Imports SelraVik.MDT.Model
Imports System.Web.Mvc
Imports NLog


Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Every action repeats an admin check through AccessService on top of the Authorize attribute.
    ''' Non-admins are redirected to the NoAccess action of the Home controller.
    ''' </summary>
    <Authorize()>
    Public Class MDTConfController
        Inherits Controller

        Private Context As MDTConfService = New MDTConfService
        Private access As AccessService = New AccessService
        Private logger As Logger = LogManager.GetCurrentClassLogger()


        Function Index() As ActionResult

            logger.Info("Requested MDT Database configuration")
            If (access.UserIsAdmin(User)) Then
                Dim objMDTConfig As MDTConfigurationModel = New MDTConfigurationModel()

                ' Values come from the configuration object returned by
                ' Utilities.GetConfiguration. Update writes them back through
                ' Utilities.SetConfiguration.
                Dim configuration As SelraVik.MDT.Web.Configuration = Utilities.GetConfiguration

                ' Read Configuration Values
                With objMDTConfig
                    .MDTDBName = configuration.MDTDBName
                    .MDTDBServer = configuration.MDTDBServer
                    .MDTDBUsername = configuration.MDTDBUser
                    .MDTDBPassword = configuration.MDTDBPassword
                    .MDTDBIntegratedSecurity = configuration.MDTDBIntegratedSecurity
                    ' Enhanced security is shown as on only when both the server and the database
                    ' name are set. With either one missing, the stored flag is ignored.
                    If (String.IsNullOrEmpty(.MDTDBServer)) OrElse (String.IsNullOrEmpty(.MDTDBName)) Then
                        .EnhancedSecurity = False
                    Else
                        .EnhancedSecurity = configuration.EnhancedSecurity
                    End If

                    ' Read possible databases
                    If (String.IsNullOrEmpty(.MDTDBServer)) Then
                        .EnhancedSecurity = False
                    Else
                        ' The list of databases is loaded only when a server is set, using the
                        ' stored user name, password and integrated-security flag. An empty string
                        ' is passed as the second argument.
                        .MDTDatabases = Context.GetDatabases(.MDTDBServer, "", .MDTDBUsername, .MDTDBPassword, .MDTDBIntegratedSecurity)
                    End If

                End With

                Return View(objMDTConfig)
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function


        ''' <summary>
        ''' Cancel skips every change but still redirects to Index. The redirect makes Index read
        ''' the configuration again, so the page shows what was actually stored.
        ''' </summary>
        <HttpPost()>
        Function Update(ByVal config As MDTConfigurationModel, ByVal SaveChanges As String) As ActionResult

            logger.Info("Requested Update of MDT Database configuration")
            If (access.UserIsAdmin(User)) Then
                If (SaveChanges <> MyRes.MDTResources.Cancel) Then

                    Dim configuration As SelraVik.MDT.Web.Configuration = Utilities.GetConfiguration

                    ' Update Configuration Values
                    If (Not String.IsNullOrEmpty(config.MDTDBServer)) AndAlso (config.MDTDBServer <> configuration.MDTDBServer) Then
                        configuration.MDTDBServer = config.MDTDBServer
                    End If
                    If Not String.IsNullOrEmpty(config.MDTDBName) AndAlso (config.MDTDBName <> configuration.MDTDBName) Then
                        configuration.MDTDBName = config.MDTDBName
                    End If
                    If (config.MDTDBIntegratedSecurity <> configuration.MDTDBIntegratedSecurity) Then
                        configuration.MDTDBIntegratedSecurity = config.MDTDBIntegratedSecurity
                    End If
                    If (config.EnhancedSecurity <> configuration.EnhancedSecurity) Then
                        configuration.EnhancedSecurity = config.EnhancedSecurity
                    End If
                    If (config.MDTDBUsername <> configuration.MDTDBUser) Then
                        configuration.MDTDBUser = config.MDTDBUsername
                    End If
                    If (config.MDTDBPassword <> configuration.MDTDBPassword) Then
                        configuration.MDTDBPassword = config.MDTDBPassword
                    End If

                    ' This runs after the merge so that it checks the final values. Enhanced
                    ' security is forced off whenever server or name is still empty, matching the
                    ' rule Index applies when reading.
                    If (String.IsNullOrEmpty(configuration.MDTDBServer)) OrElse (String.IsNullOrEmpty(configuration.MDTDBName)) Then
                        configuration.EnhancedSecurity = False
                    End If

                    ' The merged configuration is written back as a whole. Clearing the database
                    ' warning comes only after the save.
                    Utilities.SetConfiguration(configuration)

                    Utilities.ClearDatabaseWarning

                End If

                Return RedirectToAction("Index")
            End If

            logger.Warn("User has no permission to execute requested action")
            Return RedirectToAction("NoAccess", "Home", New With {.area = "", .returnUrl = ""})
        End Function

        ''' <summary>
        ''' Calls the given delegate twice, first with "Test" and then with "Test2", and always
        ''' returns True. If logmethod is Nothing, the first Invoke throws a NullReferenceException.
        ''' </summary>
        Function HelloWorld(ByVal logmethod As Action(Of String)) As Boolean
            logmethod.Invoke("Test")
            logmethod.Invoke("Test2")

            Return True

        End Function
    End Class

End Namespace
