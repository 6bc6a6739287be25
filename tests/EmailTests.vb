Imports Existco.OAuth2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>The "no product" e-mail by each SMTPAuthMethod, read back from the stand-ins.</summary>
Public Class EmailTests
    ''' <summary>
    ''' This folder holds the received messages, one file each, and Delivered searches it by
    ''' subject.
    ''' </summary>
    Private Shared ReadOnly MailFolder As String = IO.Path.Combine(Service.RepoRoot, "run", "mail")

    Private Shared Sub UseMethod(strMethod As String)
        Service.SetConfig("SMTPAuthMethod", strMethod)
        Service.SetConfig("SMTPServer", "127.0.0.1")
        Service.SetConfig("SMTPPort", "2525")
        Service.SetConfig("SMTPStartTLS", "false")
        Service.SetConfig("SMTPUser", "orders@example.com")
        Service.SetConfig("SMTPPassword", FentaNex.Security.DESEncryptString("p4ss word"))
    End Sub

    Private Shared Sub SetToken(strKey As String, strRefreshToken As String, dtmExpires As DateTime)
        ' Stores a token whose access token is "stored-access", as DES-encrypted JSON. dtmExpires
        ' decides whether the service uses it as is or must refresh it, and a Nothing refresh
        ' token leaves nothing to refresh with.
        Service.SetConfig(strKey, FentaNex.Security.DESEncryptString(JsonConvert.SerializeObject(New OAuth2Token With {.AccessToken = "stored-access", .RefreshToken = strRefreshToken, .ExpiresAt = dtmExpires})))
    End Sub

    Private Shared Function ReadToken(strKey As String) As OAuth2Token
        ' Reads the token straight from the Config table to see what the service saved after a
        ' refresh.
        Using cnn As New System.Data.SqlClient.SqlConnection(Service.ConfigConnection)
            cnn.Open()
            Using cmd As New System.Data.SqlClient.SqlCommand("SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = @Key", cnn)
                cmd.Parameters.AddWithValue("@Key", strKey)
                Return JsonConvert.DeserializeObject(Of OAuth2Token)(FentaNex.Security.DESDecryptString(CStr(cmd.ExecuteScalar())))
            End Using
        End Using
    End Function

    ' Posts the form (without the fields named in omit) and returns the answer
    Private Shared Function Send(strSubject As String, ParamArray omit As String()) As HttpResponseMessage
        ' These four fields make up the whole form; a test names one in omit to leave it out.
        Dim fields As New Dictionary(Of String, String) From {{"SmtpFrom", "shop@example.com"}, {"To", "buyer@example.com"}, {"Subject", strSubject}, {"Message", "Product 17 is out of stock."}}
        For Each strField In omit
            fields.Remove(strField)
        Next
        Return Service.Send(HttpMethod.Post, "SMS/SendNoProductEmail", New FormUrlEncodedContent(fields))
    End Function

    Private Shared Function Sent(strSubject As String) As String
        ' Requires the exact success JSON, then returns the delivered message, or Nothing if none
        ' arrived.
        Dim response = Send(strSubject)
        Dim body = response.Content.ReadAsStringAsync().Result
        Check.Equal("{""Result"":""Email Successful"",""Error"":""""}", body)
        Return Delivered(strSubject)
    End Function

    ' The kept message with this subject, Nothing if none
    Private Shared Function Delivered(strSubject As String) As String
        ' Each subject carries a new GUID, so only the message from this call can match even when
        ' files from earlier sends remain.
        Return IO.Directory.GetFiles(MailFolder).Select(Function(f) IO.File.ReadAllText(f)).FirstOrDefault(Function(m) m.Contains("Subject: " & strSubject))
    End Function

    Private Shared Function ErrorOf(strSubject As String) As String
        ' For a send that must fail: requires status 500 and that no message with this subject
        ' arrived, then returns ExceptionMessage from the error body.
        Dim response = Send(strSubject)
        Check.Equal(500, CInt(response.StatusCode))
        Check.That(Delivered(strSubject) Is Nothing, "nothing sent")
        Return CStr(JToken.Parse(response.Content.ReadAsStringAsync().Result)("ExceptionMessage"))
    End Function

    Public Shared Sub SendNoProductEmailByPassword()
        ' An absent SMTPAuthMethod and "plain" must both log in with user and password. The first
        ' header line records the login, and either the PLAIN or the LOGIN mechanism is accepted.
        For Each strMethod In {Nothing, "plain"}
            UseMethod(strMethod)
            Dim strSubject = "No product " & Guid.NewGuid().ToString()
            Dim message = Sent(strSubject)
            Check.That(message.StartsWith("X-Stand-In-Login: PLAIN orders@example.com p4ss word" & vbCrLf) OrElse message.StartsWith("X-Stand-In-Login: LOGIN orders@example.com p4ss word" & vbCrLf), message)
            Check.That(message.Contains("To: buyer@example.com") AndAlso message.Contains("Product 17 is out of stock."), message)
        Next
    End Sub

    ' Unset, SMTPStartTLS and SMTPPort keep their defaults: STARTTLS (which the stand-in lacks) and 587
    Public Shared Sub UnsetStartTlsAndPortKeepDefaults()
        UseMethod("plain")
        ' With SMTPStartTLS unset the service asks for STARTTLS, which the server on 2525 does not
        ' offer, so sending fails with a message that mentions it.
        Service.SetConfig("SMTPStartTLS", Nothing)
        Check.That(ErrorOf("No TLS " & Guid.NewGuid().ToString()).Contains("STARTTLS"), "no login without STARTTLS")

        Service.SetConfig("SMTPStartTLS", "false")
        Service.SetConfig("SMTPPort", Nothing)
        ' With SMTPPort unset the service must connect to 587. This listener accepts that
        ' connection and closes it, so the send fails, and a completed accept proves which port
        ' was used.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 587)
        listener.Start()
        Try
            Dim accepted = listener.AcceptTcpClientAsync()
            accepted.ContinueWith(Sub(t) t.Result.Close(), TaskContinuationOptions.OnlyOnRanToCompletion)
            ErrorOf("Port " & Guid.NewGuid().ToString())
            ' ErrorOf waits for the response, so by then the connection has already been accepted
            ' if it went to 587.
            Check.Equal(TaskStatus.RanToCompletion, accepted.Status, "connected to port 587")
        Finally
            listener.Stop()
        End Try
    End Sub

    Public Shared Sub MissingFieldSendsNothing()
        UseMethod("plain")
        For Each strField In {"SmtpFrom", "To", "Subject", "Message"}
            Dim strSubject = "Missing " & Guid.NewGuid().ToString()
            ' A missing field gets this exact body and nothing is sent; the status code is not
            ' checked.
            Check.Equal("{""Error"":""Parameters missing!""}", Send(strSubject, strField).Content.ReadAsStringAsync().Result, strField)
            Check.That(Delivered(strSubject) Is Nothing, "nothing sent")
        Next
    End Sub

    Public Shared Sub NoAuthSendsWithoutLogin()
        UseMethod("noauth")
        Dim strSubject = "No auth " & Guid.NewGuid().ToString()
        ' With noauth the first header line records that no login happened.
        Check.That(Sent(strSubject).StartsWith("X-Stand-In-Login: none" & vbCrLf), "no AUTH")
    End Sub

    Public Shared Sub MicrosoftOAuth2UsesOrRefreshesToken()
        UseMethod("msoauth2")
        ' The token expires in an hour, so the stored access token is used unchanged.
        SetToken("SMTPMicrosoftOAuth2Token", "ms-refresh", DateTime.UtcNow.AddHours(1))
        Check.That(Sent("MS valid " & Guid.NewGuid().ToString()).StartsWith("X-Stand-In-Login: XOAUTH2 orders@example.com stored-access" & vbCrLf), "valid token used")

        ' The token expired an hour ago, so the service must refresh it. It then saves the new
        ' access token with a future expiry, keeps the refresh token "ms-refresh" and logs in with
        ' the new token.
        SetToken("SMTPMicrosoftOAuth2Token", "ms-refresh", DateTime.UtcNow.AddHours(-1))
        Dim message = Sent("MS expired " & Guid.NewGuid().ToString())
        Dim stored = ReadToken("SMTPMicrosoftOAuth2Token")
        Check.That(stored.AccessToken.StartsWith("stand-in-") AndAlso stored.ExpiresAt > DateTime.UtcNow, "refreshed token stored")
        Check.Equal("ms-refresh", stored.RefreshToken)
        Check.That(message.StartsWith("X-Stand-In-Login: XOAUTH2 orders@example.com " & stored.AccessToken & vbCrLf), message)
    End Sub

    Public Shared Sub GoogleOAuth2RefreshesAndSendsThroughGmail()
        UseMethod("googleoauth2")
        ' The token expired five minutes ago, so a refresh is needed; this method logs in with a
        ' Bearer line carrying the refreshed access token.
        SetToken("SMTPGoogleOAuth2Token", "google-refresh", DateTime.UtcNow.AddMinutes(-5))
        Dim message = Sent("Google " & Guid.NewGuid().ToString())
        Dim stored = ReadToken("SMTPGoogleOAuth2Token")
        Check.That(stored.AccessToken.StartsWith("stand-in-"), "refreshed token stored")
        Check.That(message.StartsWith("X-Stand-In-Login: Bearer " & stored.AccessToken & vbCrLf) AndAlso message.Contains("Product 17 is out of stock."), message)
    End Sub

    Public Shared Sub TokenAndMethodErrorsSendNothing()
        UseMethod("msoauth2")
        ' Each case below (no token row, an expired token without a refresh token, an unknown
        ' method) must fail with its own message and send nothing.
        Service.SetConfig("SMTPMicrosoftOAuth2Token", Nothing)
        Check.That(ErrorOf("No token " & Guid.NewGuid().ToString()).StartsWith("OAuth2 token is not available in the database."), "no token")

        UseMethod("googleoauth2")
        SetToken("SMTPGoogleOAuth2Token", Nothing, DateTime.UtcNow.AddMinutes(-5))
        Check.That(ErrorOf("Expired " & Guid.NewGuid().ToString()).StartsWith("OAuth2 token has expired and token refreshing is not possible."), "expired, no refresh token")

        UseMethod("carrier-pigeon")
        Check.Equal("Invalid value for config 'SMTPAuthMethod' in IXRORIO database.", ErrorOf("Invalid " & Guid.NewGuid().ToString()))
    End Sub
End Class
