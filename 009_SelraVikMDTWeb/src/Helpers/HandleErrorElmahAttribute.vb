Imports System
Imports System.Web.Mvc
Imports System.Web
Imports Elmah

Namespace Helpers
''' <summary>
''' MVC error filter that also reports handled exceptions to ELMAH.
''' </summary>
Public Class HandleErrorElmahAttribute
    Inherits HandleErrorAttribute
    Public Overrides Sub OnException(ByVal context As ExceptionContext)
        ' The base filter runs first and sets ExceptionHandled when it shows its error view. Only
        ' those exceptions are reported here.
        MyBase.OnException(context)

        Dim e As Exception = context.Exception
        ' Exit if this exception is not handled
        If (Not context.ExceptionHandled) Then Exit Sub

        ' Raise the exception with ELMAH error signal
        If (RaiseErrorSignal(e)) Then Exit Sub
        'Check if we should ignore this Exception
        If (IsFiltered(context)) Then Exit Sub
        'Log it with ELMAH
        LogException(e)
    End Sub

    ''' <summary>
    ''' Returns True only when a signal was raised. The caller then skips the filter check and the
    ''' direct log.
    ''' </summary>
    Private Shared Function RaiseErrorSignal(ByVal e As Exception) As Boolean

        Dim current As HttpContext = HttpContext.Current
        If (current Is Nothing) Then
            Return False
        End If
        Dim signal As ErrorSignal = ErrorSignal.FromContext(current)
        If (signal Is Nothing) Then
            Return False
        End If
        signal.Raise(e, current)
        Return True
    End Function

    ''' <summary>
    ''' True means the elmah/errorFilter assertion matches and the error is dropped. With no filter
    ''' section, nothing is filtered.
    ''' </summary>
    Private Shared Function IsFiltered(ByVal context As ExceptionContext) As Boolean

        ' Get the configured filters from the configuration and test the current context
        Dim config As ErrorFilterConfiguration = TryCast(context.HttpContext.GetSection("elmah/errorFilter"), ErrorFilterConfiguration)
        If config Is Nothing Then
            Return False
        End If

        Dim testContext As New ErrorFilterModule.AssertionHelperContext(context.Exception, HttpContext.Current)
        Return config.Assertion.Test(testContext)

    End Function

    Private Shared Sub LogException(ByVal e As Exception)
        'Get the current HttpContext so we can pass it along to the log (useful for filtering)
        Dim context As HttpContext = HttpContext.Current
        ' Log the exception with Elmah
        ErrorLog.GetDefault(context).Log(New [Error](e, context))
    End Sub
End Class
End Namespace
