Imports System.Web.Routing

''' <summary>
''' The application: the route table, and the system settings loaded at start.
''' </summary>
Public Class MvcApplication
    Inherits HttpApplication

    Sub Application_Start()
        Common.QuerySystemSettings()
        RouteTable.Routes.IgnoreRoute("{resource}.axd/{*pathInfo}")
        RouteTable.Routes.MapRoute(
            name:="Default",
            url:="{controller}/{action}/{id}",
            defaults:=New With {.controller = "Account", .action = "Login", .id = UrlParameter.Optional})
    End Sub

End Class
