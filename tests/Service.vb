Imports System.Xml.Linq

''' <summary>Calls the started service as a user does, with the ApiKey set in src/Web.config.</summary>
Public Class Service
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SERVICE_URL"), "http://127.0.0.1:8080/")
    Public Shared ReadOnly RepoRoot As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
    Public Shared ReadOnly ApiKey As String = XDocument.Load(IO.Path.Combine(RepoRoot, "src", "Web.config")).Descendants("setting").First(Function(e) e.Attribute("name").Value = "ApiKey").Value.Trim()

    Public Shared Function Send(method As HttpMethod, path As String, Optional content As HttpContent = Nothing, Optional key As String = Nothing) As HttpResponseMessage
        Using client As New HttpClient()
            Dim request As New HttpRequestMessage(method, BaseUrl & path) With {.Content = content}
            If key Is Nothing OrElse key.Length > 0 Then request.Headers.Add("ApiKey", If(key, ApiKey))
            Return client.SendAsync(request).Result
        End Using
    End Function

    ' The body of a call that must answer 200
    Public Shared Function Call200(method As HttpMethod, path As String, Optional content As HttpContent = Nothing) As String
        Dim response = Send(method, path, content)
        Dim body = response.Content.ReadAsStringAsync().Result
        Check.Equal(200, CInt(response.StatusCode), body)
        Return body
    End Function
End Class

Public Class Check
    Public Shared Sub Equal(expected As Object, actual As Object, Optional what As String = "")
        If Not Object.Equals(expected, actual) Then
            Throw New Exception(String.Format("expected <{0}>, got <{1}> {2}", expected, actual, what))
        End If
    End Sub

    Public Shared Sub That(condition As Boolean, what As String)
        If Not condition Then Throw New Exception("not so: " & what)
    End Sub
End Class
