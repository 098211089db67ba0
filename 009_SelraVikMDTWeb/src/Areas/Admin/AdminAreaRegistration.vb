Imports System.Web.Mvc

Namespace Areas.Admin
    ''' <summary>
    ''' Picked up by AreaRegistration.RegisterAllAreas at application start.
    ''' </summary>
    Public Class AdminAreaRegistration
        Inherits AreaRegistration

        Public Overrides ReadOnly Property AreaName() As String
            Get
                Return "Admin"
            End Get
        End Property

        ''' <summary>
        ''' The Elmah route is mapped first so Admin/Elmah/detail reaches ElmahController.Index with
        ''' type = detail. Otherwise the default route would read it as controller Elmah, action
        ''' detail.
        ''' </summary>
        Public Overrides Sub RegisterArea(ByVal context As AreaRegistrationContext)
            ' The error log's pages (ELMAH's resource names: detail, ...)
            context.MapRoute( _
                "Admin_elmah", _
                "Admin/Elmah/{type}", _
                New With {.controller = "Elmah", .action = "Index", .type = UrlParameter.Optional} _
            )
            ' Every other admin URL. The action defaults to Index and the id may be left off, e.g.
            ' Admin/User/Edit/5.
            context.MapRoute( _
                "Admin_default", _
                "Admin/{controller}/{action}/{id}", _
                New With {.action = "Index", .id = UrlParameter.Optional} _
            )
        End Sub
    End Class
End Namespace
