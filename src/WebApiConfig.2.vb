Module WebApiConfig
	Public Sub Register(ByVal config As System.Web.Http.HttpConfiguration)
		config.Routes.MapHttpRoute("DefaultApi", "Api/{controller}/{id}", New With {.id = System.Web.Http.RouteParameter.Optional})
	End Sub
End Module
