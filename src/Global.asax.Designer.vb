Partial Public Class WebApiApplication
    Inherits System.Web.HttpApplication
    
End Class
