''' <summary>The health check and the API key gate.</summary>
Public Class ApiTests
    Public Shared Sub HealthCheckAnswers()
        ' The body is a JSON-encoded string, so the expected text keeps its surrounding double
        ' quotes.
        Check.Equal("""Test Successful!""", Service.Call200(HttpMethod.Get, "SMS/Test"))
    End Sub

    Public Shared Sub WrongOrMissingKeyIsForbidden()
        ' An empty key makes Service.Send leave out the ApiKey header, so the loop covers a wrong
        ' key and a missing one.
        For Each strKey In {"wrong-key", ""}
            Dim response = Service.Send(HttpMethod.Get, "SMS/Test", key:=strKey)
            Check.Equal(403, CInt(response.StatusCode), "key '" & strKey & "'")
            Check.Equal("""Invalid Api Key""", response.Content.ReadAsStringAsync().Result)
        Next
    End Sub
End Class
