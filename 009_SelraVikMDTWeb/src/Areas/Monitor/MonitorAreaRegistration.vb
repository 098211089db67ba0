Imports System.Web.Mvc

Namespace Areas.Monitor
    Public Class MonitorAreaRegistration
        Inherits AreaRegistration

        Public Overrides ReadOnly Property AreaName() As String
            Get
                Return "Monitor"
            End Get
        End Property

        Public Overrides Sub RegisterArea(ByVal context As AreaRegistrationContext)
            ' URLs such as "/Monitor/Deployment" reach DeploymentController.Index, because action
            ' defaults to Index and id is optional. No controller default is given, so the URL
            ' must name a controller.
            context.MapRoute( _
                "Monitor_default", _
                "Monitor/{controller}/{action}/{id}", _
                New With {.action = "Index", .id = UrlParameter.Optional} _
            )
        End Sub
    End Class
End Namespace
