' Stand-in for Microsoft's and Google's OAuth2 token endpoints and Gmail's send API, on 127.0.0.1:
'   POST .../token        refresh_token grant: a new access token that expires in an hour
'   POST .../messages/send  {"raw": base64url MIME}: the message is kept as SmtpServer keeps one,
'                          its login line being the request's Authorization header
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json

Public Class OAuthServer
    ' keeps the messages Gmail's API is given
    Private ReadOnly m_smtpMail As SmtpServer

    Public Sub New(smtpMail As SmtpServer)
        m_smtpMail = smtpMail
    End Sub

    Public Sub Start(intPort As Integer)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & intPort & "/")
        listener.Start()
        Task.Run(Sub()
                     Do
                         Dim context = listener.GetContext()
                         Task.Run(Sub() Handle(context))
                     Loop
                 End Sub)
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim strBody = New StreamReader(context.Request.InputStream).ReadToEnd()
        Dim intStatus = 200
        Dim answer As Object
        Dim strPath = context.Request.Url.AbsolutePath
        If strPath.EndsWith("/token") Then
            Dim form = Web.HttpUtility.ParseQueryString(strBody)
            If form("grant_type") = "refresh_token" AndAlso Not String.IsNullOrEmpty(form("refresh_token")) Then
                answer = New Dictionary(Of String, Object) From {{"access_token", "stand-in-" & Guid.NewGuid().ToString("N")}, {"token_type", "Bearer"}, {"expires_in", 3600}}
            Else
                intStatus = 400
                answer = New Dictionary(Of String, Object) From {{"error", "invalid_grant"}}
            End If
        ElseIf strPath.EndsWith("/messages/send") AndAlso ("" & context.Request.Headers("Authorization")).StartsWith("Bearer ") Then
            Dim strRaw = JsonDocument.Parse(strBody).RootElement.GetProperty("raw").GetString().Replace("-"c, "+"c).Replace("_"c, "/"c)
            strRaw = strRaw.PadRight(strRaw.Length + (4 - strRaw.Length Mod 4) Mod 4, "="c)
            m_smtpMail.Keep(context.Request.Headers("Authorization"), Encoding.UTF8.GetString(Convert.FromBase64String(strRaw)))
            answer = New Dictionary(Of String, Object) From {{"id", Guid.NewGuid().ToString("N")}, {"labelIds", {"SENT"}}}
        Else
            intStatus = If(strPath.EndsWith("/messages/send"), 401, 404)
            answer = New Dictionary(Of String, Object) From {{"error", intStatus}}
        End If
        Dim data = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(answer))
        context.Response.StatusCode = intStatus
        context.Response.ContentType = "application/json"
        context.Response.OutputStream.Write(data, 0, data.Length)
        context.Response.Close()
    End Sub
End Class
