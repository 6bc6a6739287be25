Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq

''' <summary>Calls the started service as a user does, with the ApiKey set in src/Web.config.</summary>
Public Class Service
    ''' <summary>
    ''' SERVICE_URL overrides the address; it must end with "/" because paths are appended to it
    ''' directly.
    ''' </summary>
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SERVICE_URL"), "http://127.0.0.1:8080/")
    ''' <summary>
    ''' Two folders up from the build output directory is taken as the repository root, which holds
    ''' src, run and start.sh.
    ''' </summary>
    Public Shared ReadOnly RepoRoot As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
    Public Shared ReadOnly ApiKey As String = Setting("ApiKey")
    ' unpooled, as the stand-in is restarted by one test
    Public Shared ReadOnly ConfigConnection As String = Setting("ConnectionStringIXRORIO") & ";Pooling=false"
    Public Shared ReadOnly AttachmentFolder As String = IO.Path.Combine(RepoRoot, "run", "attachments")

    Public Shared Function Setting(strName As String) As String
        ' Loads src/Web.config on each call and returns the trimmed text of the first setting
        ' element with that name attribute; First throws if none matches.
        Return XDocument.Load(IO.Path.Combine(RepoRoot, "src", "Web.config")).Descendants("setting").First(Function(e) e.Attribute("name").Value = strName).Value.Trim()
    End Function

    ' Sets (or, with Nothing, removes) a Config value in the IXRORIO database, as an admin does
    Public Shared Sub SetConfig(strKey As String, strValue As String)
        ' Deleting before inserting leaves at most one row for the key, and none when the value is
        ' Nothing, so the service then sees the key as unset.
        Using cnn As New SqlConnection(ConfigConnection)
            cnn.Open()
            Using cmd As New SqlCommand("DELETE FROM [Config] WHERE [fldConfigKey] = @Key", cnn)
                cmd.Parameters.AddWithValue("@Key", strKey)
                cmd.ExecuteNonQuery()
            End Using
            If strValue IsNot Nothing Then
                Using cmd As New SqlCommand("INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES (@Key, @Value)", cnn)
                    cmd.Parameters.AddWithValue("@Key", strKey)
                    cmd.Parameters.AddWithValue("@Value", strValue)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub

    Public Shared Function Json(method As HttpMethod, path As String, Optional content As HttpContent = Nothing) As JToken
        ' A body of "null" parses to a JToken of type Null, which callers use to detect a missing
        ' row.
        Return JToken.Parse(Call200(method, path, content))
    End Function

    Public Shared Function Send(method As HttpMethod, path As String, Optional content As HttpContent = Nothing, Optional key As String = Nothing) As HttpResponseMessage
        Using client As New HttpClient()
            Dim request As New HttpRequestMessage(method, BaseUrl & path) With {.Content = content}
            ' A Nothing key sends the configured ApiKey, an empty key sends no header, and any
            ' other key is sent as given.
            If key Is Nothing OrElse key.Length > 0 Then request.Headers.Add("ApiKey", If(key, ApiKey))
            ' SendAsync by default reads the whole body before completing, so callers can still
            ' read Content after the client is disposed.
            Return client.SendAsync(request).Result
        End Using
    End Function

    ' The body of a call that must answer 200
    Public Shared Function Call200(method As HttpMethod, path As String, Optional content As HttpContent = Nothing) As String
        Dim response = Send(method, path, content)
        Dim body = response.Content.ReadAsStringAsync().Result
        ' The body goes into the failure message, so a non-200 answer shows what the service said.
        Check.Equal(200, CInt(response.StatusCode), body)
        Return body
    End Function
End Class

Public Class Check
    Public Shared Sub Equal(expected As Object, actual As Object, Optional what As String = "")
        ' Object.Equals on boxed values needs matching types: 200 against CInt(status) passes, but
        ' 200 against a Long 200 would fail.
        If Not Object.Equals(expected, actual) Then
            Throw New Exception(String.Format("expected <{0}>, got <{1}> {2}", expected, actual, what))
        End If
    End Sub

    Public Shared Sub That(condition As Boolean, what As String)
        If Not condition Then Throw New Exception("not so: " & what)
    End Sub
End Class
