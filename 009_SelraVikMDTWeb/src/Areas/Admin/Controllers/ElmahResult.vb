Imports System.Web

Imports System.Web.Mvc

Imports elmah

Namespace Areas.Admin.Controllers
    ''' <summary>
    ''' An action result that hands the current request to the page handler from ELMAH's
    ''' ErrorLogPageFactory. It runs either for the main log page or for a named sub-resource of it.
    ''' </summary>
    Friend Class ElmahResult
        Inherits ActionResult

        Private ReadOnly _resourceType As String

        Public Sub New(ByVal resourceType As String)
            _resourceType = resourceType
        End Sub

        Public Sub New()
            Me.New(Nothing)
        End Sub

        Public Overloads Overrides Sub ExecuteResult(ByVal context As ControllerContext)

            Dim factory = New ErrorLogPageFactory()

            ' When a resource type is given, the request path is rewritten so the handler sees "/"
            ' plus that type as the path info. FilePath supplies the file path. For type "detail"
            ' and request path /x/detail, the file path becomes /x and the path info becomes
            ' /detail. The query string is kept as it was.
            If Not String.IsNullOrEmpty(_resourceType) Then
                Dim path = "/" & _resourceType
                context.HttpContext.RewritePath(FilePath(context), path, context.HttpContext.Request.QueryString.ToString())
            End If

            Dim httpContext = GetCurrentContextAsHttpContext(context)
            Dim handler = factory.GetHandler(httpContext, Nothing, Nothing, Nothing)
            Dim asyncHandler = TryCast(handler, IHttpAsyncHandler)

            If Not IsNothing(asyncHandler) Then
                ' An async handler is started with a callback that does nothing. The IAsyncResult
                ' it returns is not kept.
                asyncHandler.BeginProcessRequest(httpContext, Sub(cb) Return, Nothing)
            Else
                handler.ProcessRequest(httpContext)
            End If

        End Sub

        Private Shared Function GetCurrentContextAsHttpContext(ByVal context As ControllerContext) As HttpContext
            ' The factory's GetHandler call needs a System.Web.HttpContext, not the
            ' HttpContextBase wrapper. The application instance exposes that concrete context.
            Return context.HttpContext.ApplicationInstance.Context
        End Function

        Private Function FilePath(ByVal context As ControllerContext) As String

            ' For "stylesheet" the full request path is used as the file path. Every other type
            ' has "/" plus the type removed from the path.
            If _resourceType = "stylesheet" Then Return context.HttpContext.Request.Path

            Return context.HttpContext.Request.Path.Replace(String.Format("/{0}", _resourceType), String.Empty)

        End Function

    End Class


End Namespace
