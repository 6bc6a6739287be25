Imports System.Web.Http
Imports System.Web.Http.Filters
Imports System.Data.SqlClient
Imports FentaNex.Security
Imports System.Net.Http
Imports System.Net
Imports System.Threading


Public Class WebApiApplication
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start()
        GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)
        ' Added after WebApiConfig.Register runs, as a global handler, so every Web API request
        ' meets the key check before any controller sees it.
        GlobalConfiguration.Configuration.MessageHandlers.Add(New ApiKeyHandler)
    End Sub
End Class

'This code checks for an ApiKey in the header and makes sure it is valid,
'else returns a 403 Forbidden response.
Public Class ApiKeyHandler
    Inherits DelegatingHandler

    Protected Overrides Async Function SendAsync(httpRequestMessage As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)

        ' A blank configured key makes every request throw instead of being answered, so nothing
        ' is served until the setting is filled in.
        If String.IsNullOrWhiteSpace(My.Settings.ApiKey) Then
            Throw New Exception("Service has not been configured!")
        End If

        Const HEADER_KEY_NAME As String = "ApiKey"

        Dim validApiKey = False

        Dim requestedApiKey As IEnumerable(Of String) = Nothing
        If httpRequestMessage.Headers.TryGetValues(HEADER_KEY_NAME, requestedApiKey) Then
            ' Only the first value of the header is compared, and String.Equals matches it exactly
            ' and case-sensitively.
            validApiKey = (requestedApiKey.FirstOrDefault).Equals(My.Settings.ApiKey)
        End If

        If Not validApiKey Then
            Return httpRequestMessage.CreateResponse(HttpStatusCode.Forbidden, "Invalid Api Key")
        End If

        ' A matching key passes the request on to the rest of the pipeline unchanged.
        Return Await MyBase.SendAsync(httpRequestMessage, cancellationToken)
    End Function

End Class
