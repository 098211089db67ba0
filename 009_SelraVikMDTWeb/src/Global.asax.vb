Imports System.Web.Mvc
Imports System.Web.Routing

''' <summary>
''' Application startup: areas first, then the global error filter, then the routes.
''' </summary>
Public Class MvcApplication
    Inherits System.Web.HttpApplication

    Shared Sub RegisterGlobalFilters(ByVal filters As GlobalFilterCollection)
        ' Every controller action gets the HandleErrorElmahAttribute filter.
        filters.Add(New Helpers.HandleErrorElmahAttribute())
    End Sub

    Shared Sub RegisterRoutes(ByVal routes As RouteCollection)
        ' Requests for .axd handlers stay out of MVC routing.
        routes.IgnoreRoute("{resource}.axd/{*pathInfo}")

        ' The hubs (MDTHub, Chat) answer under ~/signalr
        routes.MapHubs()

        ' The lists of an identity, which their controllers redirect to by these names
        For Each name In {"Applications", "Administrators", "Gateways", "ADSites", "Settings", "Roles", "Packages"}
            ' E.g. Roles/Computer/12 reaches RolesController.Index with IdentityType "Computer"
            ' and IdentityID 12.
            routes.MapRoute(name, name & "/{IdentityType}/{IdentityID}", New With {.controller = name, .action = "Index"})
        Next

        ' The namespace limits Default to the root controllers, so a controller name that an area
        ' also uses doesn't match twice.
        routes.MapRoute( _
            "Default", _
            "{controller}/{action}/{id}", _
            New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional}, _
            New String() {"SelraVik.MDT.Web"} _
        )

    End Sub

    Sub Application_Start()
        ' Areas register first, so Admin routes sit ahead of the catch-all Default route and win
        ' for Admin/... URLs.
        AreaRegistration.RegisterAllAreas()

        RegisterGlobalFilters(GlobalFilters.Filters)
        RegisterRoutes(RouteTable.Routes)
    End Sub
End Class
