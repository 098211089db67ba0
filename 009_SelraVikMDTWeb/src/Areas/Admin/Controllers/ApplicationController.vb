Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Services
Imports NLog
Imports System.IO
Imports System.Web
Imports System.Web.Mvc
Imports System.Xml
Imports Telerik.Web.Mvc

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' Applications are managed through listing, search, rename, deletion and reference removal,
    ''' plus an upload that imports an application XML file. Every action checks admin rights first.
    ''' </summary>
    <Authorize()>
    Public Class ApplicationController
        Inherits System.Web.Mvc.Controller

        Private _logger As Logger = LogManager.GetCurrentClassLogger()
        ''' <summary>
        ''' Both services are created per controller instance at field initialisation.
        ''' </summary>
        Private Context As New ApplicationService
        Private access As New AccessService

        ''' <summary>
        ''' This returns the page shell only; the data comes from the other actions of this
        ''' controller.
        ''' </summary>
        Function Index() As ActionResult
            _logger.Info("Request to show list of Applications")

            If access.UserIsAdmin(User) = True Then
                Return View()
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

        ''' <summary>
        ''' This returns the unfiltered list as a plain view model. There is no GridAction attribute
        ''' here, so no GridModel wrapper is built.
        ''' </summary>
        Function _Index() As ActionResult
            _logger.Info("Request to show list of Applications")

            If access.UserIsAdmin(User) = True Then
                Dim model As IQueryable(Of ApplicationListModel)
                'build elements list
                model = Context.GetApplications("")
                Return View(model)
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

        ''' <summary>
        ''' The search string goes back to the view through ViewBag and is also used as the filter
        ''' for the grid rows.
        ''' </summary>
        <GridAction()> _
        Function _Search(Optional ByVal searchstring As String = "") As ActionResult
            If access.UserIsAdmin(User) = True Then
                Dim model As IQueryable(Of ApplicationListModel)
                'build elements list
                Dim packageCtx As New PackageService
                ViewBag.Searchstring = searchstring
                model = Context.GetApplications(searchstring)
                Return View(New GridModel(Of ApplicationListModel)(model))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' A blank name is ignored; the user always returns to Index.
        ''' </summary>
        <HttpPost()> _
        Function Delete(ByVal Application As String) As ActionResult
            _logger.Info("Request to Delete Application {0}.", Application)

            If access.UserIsAdmin(User) = True Then
                If Not Application = "" Then
                    Context.DeleteApplication(Application)
                End If

                Return RedirectToAction("Index")
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' The three identity values select the reference row, and the application name only guards
        ''' the call. The redirect passes the name as ID, which is the parameter name List expects.
        ''' </summary>
        <HttpPost()> _
        Function DeleteReference(ByVal Application As String, ByVal IdentityType As String, ByVal Sequence As Integer, ByVal IdentityID As Integer)
            _logger.Info("Request to delete Application {0} for Identity {1} ({2}).", Application, IdentityType, IdentityID)

            If access.UserIsAdmin(User) = True Then
                If Not Application = "" Then
                    Context.DeleteApplicationReference(IdentityType, IdentityID, Sequence)
                End If

                Return RedirectToAction("List", New With {.ID = Application})
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' Both fields start with the current name, so Update gets the original and the edited
        ''' value.
        ''' </summary>
        Function Edit(ByVal ID As String) As ActionResult
            _logger.Info("Request to Edit Application {0}.", ID)

            If access.UserIsAdmin(User) = True Then
                If Not ID = "" Then
                    Dim model As New ApplicationEditModel

                    model.Application = ID
                    model.NewApplication = ID
                    Return View("Edit", model)
                Else
                    Return RedirectToAction("Index")
                End If
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If

        End Function

        ''' <summary>
        ''' When the pressed button's text equals the localized Cancel resource nothing is saved.
        ''' Otherwise a rename happens only when both names are non-empty.
        ''' </summary>
        <HttpPost()> _
        Function Update(ByVal Application As String, ByVal NewApplication As String, ByVal SaveChanges As String) As ActionResult
            _logger.Info("Request to update Application {0} with {1}.", Application, NewApplication)

            If access.UserIsAdmin(User) = True Then
                If Not SaveChanges = MyRes.MDTResources.Cancel Then
                    If Not Application = "" Then
                        If Not NewApplication = "" Then
                            Context.UpdateApplication(Application, NewApplication)
                        End If
                    End If
                End If
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
            Return RedirectToAction("Index")

        End Function

        ''' <summary>
        ''' Example: an application with no references redirects to Index instead of showing an
        ''' empty page.
        ''' </summary>
        Function List(ByVal ID As String) As ActionResult
            _logger.Info("Request to list all references for Application {0}.", ID)

            If access.UserIsAdmin(User) = True Then
                Dim model As List(Of Settings_ElementReferenceModel)

                model = Context.GetApplicationReferences(ID).ToList
                If model.Count > 0 Then
                    Return View(model)
                Else
                    Return RedirectToAction("Index")
                End If
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' This feeds the List page's grid and returns an empty grid, not a redirect, when nothing
        ''' matches.
        ''' </summary>
        <GridAction()> _
        Function _List(ByVal Application As String) As ActionResult
            If access.UserIsAdmin(User) = True Then
                Dim model = Context.GetApplicationReferences(Application)
                Return View(New GridModel(Of Settings_ElementReferenceModel)(model))
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' The GET action shows the upload form; the POST overload below does the import.
        ''' </summary>
        Function Upload() As ActionResult
            _logger.Info("Request to show view to Upload MDT Application.xml file")

            If access.UserIsAdmin(User) = True Then
                Return View()
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' Each uploaded file is parsed into Application objects collected in one list, and
        ''' SynchronizeApplications runs once at the end. A Synchronize value of "Update" passes
        ''' True; any other value passes False. Errors and the result text reach Index through
        ''' TempData.
        ''' </summary>
        <AcceptVerbs(HttpVerbs.Post)> _
        Function Upload(ByVal UploadXML As String, ByVal Synchronize As String) As ActionResult
            Dim resultmessage As String
            Dim erroMessage As String
            _logger.Info("Uploaded new Application.xml file. Synchronize = {0}.", Synchronize)

            If access.UserIsAdmin(User) = True Then
                Dim cfgApps As New List(Of Application)

                resultmessage = String.Empty
                erroMessage = String.Empty
                ' UploadXML carries the pressed button's text. Cancel skips parsing and
                ' synchronising but still redirects, with an empty message.
                If Not UploadXML = MyRes.MDTResources.Cancel Then
                    ' Enumerating Request.Files yields the form field keys, which are then used to
                    ' fetch each file. Files are processed one by one and their applications merge
                    ' into cfgApps.
                    For Each File As String In Request.Files
                        'Get File
                        Dim hpf As HttpPostedFileBase = Request.Files(File)
                        ' An empty file adds a message and is skipped, while the other files are
                        ' still processed.
                        If hpf.ContentLength > 0 Then
                            Try
                                ' The name test is a case-sensitive substring check. For example,
                                ' "Applications.xml" and "MyApplications.xml.bak" pass, but
                                ' "applications.xml" fails.
                                If hpf.FileName.Contains("Applications") AndAlso hpf.FileName.Contains(".xml") Then
                                    'Load file

                                    Dim doc As New XmlDocument
                                    ' With no resolver set, the document loader does not fetch
                                    ' external resources that the uploaded XML refers to.
                                    doc.XmlResolver = Nothing
                                    doc.Load(hpf.InputStream)

                                    ' This XPath selects application elements that sit directly
                                    ' under a root element named applications.
                                    For Each Node As XmlNode In doc.SelectNodes("applications/application")
                                        Dim AppID As XmlAttribute
                                        Dim cfgApp As New Application
                                        Dim blnEnable As Boolean
                                        Dim blnHide As Boolean

                                        ' A node without a guid attribute is skipped entirely.
                                        AppID = Node.Attributes("guid")
                                        If Not AppID Is Nothing Then
                                            cfgApp.ApplicationID = AppID.Value

                                            ' Enable defaults to True and hide, below, to False. A
                                            ' missing attribute throws on .Value, and a text CBool
                                            ' cannot convert (for example "yes", while "True"
                                            ' works) throws too; the empty Catch keeps the default
                                            ' in both cases.
                                            blnEnable = True
                                            Try
                                                blnEnable = CBool(Node.Attributes("enable").Value)
                                            Catch e As Exception
                                            End Try
                                            cfgApp.enable = blnEnable

                                            blnHide = False
                                            Try
                                                blnHide = CBool(Node.Attributes("hide").Value)
                                            Catch e As Exception
                                            End Try
                                            cfgApp.hide = blnHide

                                            ' FullName is preferred; Name is the fallback when
                                            ' FullName is missing or empty.
                                            cfgApp.Name = GetXMLNodeInnerText(Node.SelectSingleNode("FullName"))
                                            If cfgApp.Name = "" Then
                                                cfgApp.Name = GetXMLNodeInnerText(Node.SelectSingleNode("Name"))
                                            End If

                                            cfgApp.Version = GetXMLNodeInnerText(Node.SelectSingleNode("Version"))
                                            cfgApp.Publisher = GetXMLNodeInnerText(Node.SelectSingleNode("Publisher"))
                                            cfgApp.Language = GetXMLNodeInnerText(Node.SelectSingleNode("Language"))

                                            ' An entry with an empty guid or no name is dropped
                                            ' without a message.
                                            If Not String.IsNullOrEmpty(cfgApp.ApplicationID) AndAlso Not String.IsNullOrEmpty(cfgApp.Name) Then
                                                cfgApps.Add(cfgApp)
                                            End If

                                        End If
                                    Next
                                Else
                                    ' Messages are joined with += and no separator, so the errors
                                    ' from several files run together.
                                    erroMessage += "No valid Applications.xml file selected!"
                                End If
                            Catch ex As Exception
                                ' The full exception text goes into the message shown to the user.
                                ' Applications already taken from earlier nodes of the same file
                                ' stay in cfgApps.
                                erroMessage += "Unhandled Error happened! " & ex.ToString
                            End Try
                        Else
                            erroMessage += "File is empty!"
                        End If
                    Next

                    ' Synchronising happens only when at least one application was parsed;
                    ' otherwise only the error text is reported.
                    If cfgApps.Count > 0 Then
                        If Synchronize = "Update" Then
                            resultmessage += Context.SynchronizeApplications(cfgApps, True)
                        Else
                            resultmessage += Context.SynchronizeApplications(cfgApps, False)
                        End If
                    End If

                End If

                ' Errors come first, then the service's result. TempData keeps the message across
                ' the redirect for the next request.
                TempData("Message") = erroMessage & resultmessage
                Return RedirectToAction("Index", "Application", New With {.area = "Admin"})
            Else
                _logger.Warn("User has no permission to execute requested action")
                Return RedirectToAction("NoAccess", "Home", New With {.area = ""})
            End If
        End Function

        ''' <summary>
        ''' A missing child element becomes an empty string, so callers can test the result with =
        ''' "" and never see Nothing from a missing node.
        ''' </summary>
        Private Function GetXMLNodeInnerText(ByVal Node As XmlNode) As String
            If Node IsNot Nothing Then
                Return Node.InnerText
            Else
                Return ""
            End If
        End Function
    End Class
End Namespace
