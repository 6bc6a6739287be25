<%@ Application Inherits="FentaNex.WebApiApplication" %>
