' Stand-in for the Existco.OAuth2.Smtp namespace of the maker's OAuth2 library, which no registry
' serves: only the members that SmtpEmail.vb calls. SMTP is handed on to MailKit.
Imports System.Net.Mail
Imports System.Net.Http.Headers
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit
Imports Newtonsoft.Json

Namespace Smtp

    ''' <summary>How ExtendedSmtpClient logs in once connected.</summary>
    Public MustInherit Class SmtpAuthProvider
        ''' <summary>
        ''' Each auth provider logs a connected MailKit client in in its own way. ExtendedSmtpClient
        ''' opens a new connection for each message and calls the provider set on it.
        ''' MailServiceGoogle instead posts the message as JSON to Gmail's send API, with the access
        ''' token as a bearer header.
        ''' </summary>
        Friend MustOverride Function AuthenticateAsync(client As MailKit.Net.Smtp.SmtpClient) As Task
    End Class

    ' PLAIN or LOGIN, whichever the server offers
    Public Class SmtpAuthProviderUserPass
        Inherits SmtpAuthProvider
        Protected ReadOnly m_strUser As String
        Protected ReadOnly m_strPassword As String

        Public Sub New(strUser As String, strPassword As String)
            m_strUser = strUser
            m_strPassword = strPassword
        End Sub

        Friend Overrides Function AuthenticateAsync(client As MailKit.Net.Smtp.SmtpClient) As Task
            Return client.AuthenticateAsync(m_strUser, m_strPassword)
        End Function
    End Class

    Public Class SmtpAuthProviderNoAuth
        Inherits SmtpAuthProvider

        Friend Overrides Function AuthenticateAsync(client As MailKit.Net.Smtp.SmtpClient) As Task
            Return Task.CompletedTask
        End Function
    End Class

    ' XOAUTH2 with the user and an access token in place of the password
    Public Class SmtpAuthProviderXOAuth2
        Inherits SmtpAuthProviderUserPass

        Public Sub New(strUser As String, strAccessToken As String)
            MyBase.New(strUser, strAccessToken)
        End Sub

        Friend Overrides Function AuthenticateAsync(client As MailKit.Net.Smtp.SmtpClient) As Task
            Return client.AuthenticateAsync(New SaslMechanismOAuth2(m_strUser, m_strPassword))
        End Function
    End Class

    Public Class ExtendedSmtpClient
        Private ReadOnly m_strHost As String
        Private ReadOnly m_intPort As Integer

        Public Property EnableSsl As Boolean
        Public Property AuthProvider As SmtpAuthProvider

        Public Sub New(strHost As String, intPort As Integer)
            m_strHost = strHost
            m_intPort = intPort
        End Sub

        Public Async Function SendAsync(mmMessage As MailMessage) As Task
            Using client As New MailKit.Net.Smtp.SmtpClient()
                Await client.ConnectAsync(m_strHost, m_intPort, If(EnableSsl, SecureSocketOptions.StartTls, SecureSocketOptions.None))
                Await AuthProvider.AuthenticateAsync(client)
                Await client.SendAsync(MimeMessage.CreateFromMailMessage(mmMessage))
                Await client.DisconnectAsync(True)
            End Using
        End Function
    End Class

    ''' <summary>Gmail's send API: the message goes as raw MIME, base64url-encoded.</summary>
    Public Class MailServiceGoogle
        Public Shared Async Function SendMailAsync(mmMessage As MailMessage, strAccessToken As String) As Task
            Dim strEndpoint As String = System.Configuration.ConfigurationManager.AppSettings("Existco.OAuth2.GmailSendEndpoint")
            If String.IsNullOrEmpty(strEndpoint) Then strEndpoint = "https://gmail.googleapis.com/gmail/v1/users/me/messages/send"
            Dim strRaw As String
            Using ms As New System.IO.MemoryStream()
                MimeMessage.CreateFromMailMessage(mmMessage).WriteTo(ms)
                strRaw = Convert.ToBase64String(ms.ToArray()).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
            End Using
            Using client As New HttpClient()
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", strAccessToken)
                Dim content As New StringContent(JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"raw", strRaw}}), System.Text.Encoding.UTF8, "application/json")
                Using response As HttpResponseMessage = Await client.PostAsync(strEndpoint, content)
                    If Not response.IsSuccessStatusCode Then
                        Throw New Exception("Gmail send failed: " & CInt(response.StatusCode) & " " & Await response.Content.ReadAsStringAsync())
                    End If
                End Using
            End Using
        End Function
    End Class

End Namespace
