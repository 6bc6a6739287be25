Imports System.Web.Http
Imports System.Net.Http.Headers
Imports System.Net.Http.Formatting

Public Module WebApiConfig
    Public Sub Register(ByVal config As HttpConfiguration)
        ' The handler is added before routes are mapped and sees every request, attribute-routed
        ' or not, before any controller runs.
        config.MessageHandlers.Add(New ApiKeyHandler)

        ' Web API routes
        config.MapHttpAttributeRoutes()

        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional}
        )

        ' A browser Accept header containing text/html gets JSON back instead of XML.
        config.Formatters.JsonFormatter.MediaTypeMappings.Add(New RequestHeaderMapping("Accept", "text/html", StringComparison.InvariantCultureIgnoreCase, True, "application/json"))
        ' This lets the JSON formatter read multipart/form-data and text/plain bodies, parsing
        ' them as JSON.
        config.Formatters.JsonFormatter.SupportedMediaTypes.Add(New MediaTypeHeaderValue("multipart/form-data"))
        config.Formatters.JsonFormatter.SupportedMediaTypes.Add(New MediaTypeHeaderValue("text/plain"))
    End Sub
End Module
