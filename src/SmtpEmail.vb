Imports System.Net.Mail
Imports Existco.OAuth2.Core
Imports Existco.OAuth2.Smtp
Imports Newtonsoft.Json
Imports System.Data.SqlClient

''' <summary>
''' Sends mail by the method chosen in the IXRORIO Config table. The OAuth2 client objects are shared by
''' every request in the application.
''' </summary>
Public Class SmtpEmail
  ' Microsoft OAuth2 API client ID to access Microsoft email servers
  Private Const MICROSOFT_OAUTH2_CLIENT_ID As String = "YOUR_MICROSOFT_CLIENT_ID"
  ' Microsoft OAuth2 API redirect URI to access Microsoft email servers
  Private Const MICROSOFT_OAUTH2_REDIRECT_URI As String = "myapp://pcsserviceauth"
  ' Microsoft OAuth2 API scope to access Microsoft email servers
  Private Const MICROSOFT_OAUTH2_SCOPE As String = "https://outlook.office.com/SMTP.Send offline_access"
  ' Microsoft OAuth2 API tenant ID to access Microsoft email servers
  Private Const MICROSOFT_OAUTH2_TENANT_ID As String = "common"

  ' Google OAuth2 API client ID to access Google email servers
  Private Const GOOGLE_OAUTH2_CLIENT_ID As String = "YOUR_GOOGLE_CLIENT_ID"
  ' Google OAuth2 API client secret to access Google email servers
  Private Const GOOGLE_OAUTH2_CLIENT_SECRET As String = "YOUR_GOOGLE_CLIENT_SECRET"
  ' Google OAuth2 API redirect URI to access Google email servers
  Private Const GOOGLE_OAUTH2_REDIRECT_URI As String = "http://127.0.0.1/"
  ' Google OAuth2 API scope to access Google email servers
  Private Const GOOGLE_OAUTH2_SCOPE As String = "https://www.googleapis.com/auth/gmail.send openid profile email"

  ' Stores a static handler to OAuth2 Microsoft API object
  Private Shared _MicrosoftOAuth2 As OAuth2Microsoft
  ' Stores a static handler to OAuth2 Google API object
  Private Shared _GoogleOAuth2 As OAuth2Google

  ' Static constructor initializes OAuth2 API objects
  Shared Sub New()
    ' Initialize OAuth2 Microsoft API object
    _MicrosoftOAuth2 = New OAuth2Microsoft With {
                       .ClientID = MICROSOFT_OAUTH2_CLIENT_ID,
                       .RedirectUri = MICROSOFT_OAUTH2_REDIRECT_URI,
                       .Scope = MICROSOFT_OAUTH2_SCOPE,
                       .Tenant = MICROSOFT_OAUTH2_TENANT_ID
                     }
    ' Initialize OAuth2 Google API object
    _GoogleOAuth2 = New OAuth2Google With {
                    .ClientID = GOOGLE_OAUTH2_CLIENT_ID,
                    .ClientSecret = GOOGLE_OAUTH2_CLIENT_SECRET,
                    .RedirectUri = GOOGLE_OAUTH2_REDIRECT_URI,
                    .Scope = GOOGLE_OAUTH2_SCOPE
                  }
  End Sub

  ' Returns OAuth2 Microsoft API object to access Microsoft API
  Private Shared ReadOnly Property MicrosoftOAuth2 As OAuth2Microsoft
    Get
      Return _MicrosoftOAuth2
    End Get
  End Property

  ' Returns OAuth2 Google API object to access Google API
  Private Shared ReadOnly Property GoogleOAuth2 As OAuth2Google
    Get
      Return _GoogleOAuth2
    End Get
  End Property

  Public Shared Sub SendEmail(ByVal Smtp_Server As SmtpClient, ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, ByVal strMsg As String)
    Dim message As New MailMessage()

    message.From = New MailAddress(strFrom)
    ' MailAddressCollection.Add also accepts a comma-separated list, so strTo may name several
    ' recipients.
    message.To.Add(strTo)
    message.Subject = strSubject
    message.IsBodyHtml = False
    message.Body = strMsg

    ' The send is synchronous and throws on failure; nothing here catches it.
    Smtp_Server.Send(message)
  End Sub

  ' This class is used to define a custom OAuth2 keystore, specific to the email address we use in IXRORIO, used for sending automatic email reports
  Public Class IxrorioEmailOAuth2KeyStore
    Inherits OAuth2KeyStore

    ' Stores the connection string to use when loading and saving the OAuth2 token
    Private ReadOnly m_strConnectionString As String
    ' Stores the name of the configuration option that stores the token blob in IXRORIO database
    Private ReadOnly m_strTokenConfigKey As String

    ' Constructor for email OAuth2 token keystore
    Public Sub New(ByVal strConnectionString As String, ByVal strTokenConfigKey As String)
      m_strConnectionString = strConnectionString
      m_strTokenConfigKey = strTokenConfigKey
    End Sub

    ' Method used to load the OAuth2 token from database
    Protected Overrides Sub LoadToken()
      ' Any failure to read, decrypt or parse the stored blob leaves no token.
      ' OAuth2GetAccessToken then reports that an authorization is needed, rather than surfacing
      ' the database or JSON error.
      Try
        Dim strTokenBlob As String = ReadToken()
        If Not String.IsNullOrEmpty(strTokenBlob) Then
          m_oatToken = JsonConvert.DeserializeObject(Of OAuth2Token)(strTokenBlob)
        Else
          m_oatToken = Nothing
        End If
      Catch ex As Exception
        m_oatToken = Nothing
      End Try
    End Sub

    ' Method used to save the OAuth2 token to database
    Protected Overrides Sub SaveToken()
      ' A cleared token is written as an empty blob instead of deleting the Config row.
      If m_oatToken Is Nothing Then
        ' Remove the token if it's no longer valid
        WriteToken(String.Empty)
      Else
        ' Save the token to database
        WriteToken(JsonConvert.SerializeObject(m_oatToken))
      End If
    End Sub

    ' Reads the token blob from database
    Private Function ReadToken() As String
      Dim strResult As String
      Dim strTokenEncrypted As String

      Using cnnDBConnection As New SqlConnection(m_strConnectionString)
        cnnDBConnection.Open()

        Const SQL_QUERY = "Select [fldConfigValue] From [Config] Where [fldConfigKey] = @Key"
        Using cmdQuery As New SqlCommand(SQL_QUERY, cnnDBConnection)
          cmdQuery.Parameters.Add("@Key", SqlDbType.VarChar).Value = m_strTokenConfigKey
          ' ExecuteScalar returns Nothing when no row has this key, and CStr turns that into
          ' Nothing. A NULL column value makes CStr throw instead, and LoadToken's catch turns
          ' that into no token.
          strTokenEncrypted = CStr(cmdQuery.ExecuteScalar())
        End Using

        cnnDBConnection.Close()
      End Using

      ' A missing or empty value is returned as empty without decryption, which LoadToken treats
      ' as no token.
      If String.IsNullOrEmpty(strTokenEncrypted) Then
        strResult = String.Empty
      Else
        strResult = Security.DESDecryptString(strTokenEncrypted)
      End If

      Return strResult
    End Function

    ' Writes the token blob to database
    Private Sub WriteToken(ByVal strContent As String)
      Dim strTokenEncrypted As String = Security.DESEncryptString(strContent)
      Using cnnDBConnection As New SqlConnection(m_strConnectionString)
        cnnDBConnection.Open()

        Const SQL_UPDATE = "UPDATE [Config] SET [fldConfigValue] = @Token WHERE [fldConfigKey] = @Key"
        Dim intTotalAffected As Integer
        Using cmdUpdate As New SqlCommand(SQL_UPDATE, cnnDBConnection)
          cmdUpdate.Parameters.Add("@Key", SqlDbType.VarChar).Value = m_strTokenConfigKey
          cmdUpdate.Parameters.Add("@Token", SqlDbType.NVarChar).Value = strTokenEncrypted
          intTotalAffected = cmdUpdate.ExecuteNonQuery()
        End Using

        ' The row is inserted only when the update matched no row, so the first save for a key
        ' creates its Config row and later saves overwrite it.
        If intTotalAffected = 0 Then
          Const SQL_INSERT = "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue], [ConfigDescription]) VALUES (@Key, @Token, '(String) SMTP Google OAuth2 token blob used for sending e-mails')"
          Using cmdInsert As New SqlCommand(SQL_INSERT, cnnDBConnection)
            cmdInsert.Parameters.Add("@Key", SqlDbType.VarChar).Value = m_strTokenConfigKey
            cmdInsert.Parameters.Add("@Token", SqlDbType.NVarChar).Value = strTokenEncrypted
            cmdInsert.ExecuteNonQuery()
          End Using
        End If

        cnnDBConnection.Close()
      End Using
    End Sub
  End Class

  'Email sending via SMTP
  Public Shared Async Function SendAsync(ByVal mmMessage As MailMessage) As Task
    ' Default parameters used for SMTP
    Dim strSMTPHost As String
    Dim intSMTPPort As Integer = 587
    Dim blnSMTPEnableSSL As Boolean = True
    Dim strSMTPUser As String
    Dim strSMTPPassword As String

    ' Do we have custom values for default parameters used for SMTP?
    Select Case clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPAuthMethod").ToLower()
      ' ToLower makes the method name case-insensitive. An unset SMTPAuthMethod falls into this
      ' branch, so username and password login is the default.
      Case String.Empty, "plain"
        strSMTPHost = clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPServer")
        If Not Integer.TryParse(clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPPort"), intSMTPPort) Then intSMTPPort = 587
        If Not Boolean.TryParse(clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPStartTLS"), blnSMTPEnableSSL) Then blnSMTPEnableSSL = True
        strSMTPUser = clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPUser")
        ' SMTPPassword is stored encrypted. An empty value is passed on as an empty password
        ' without decryption.
        strSMTPPassword = clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPPassword")

        '
        ' Connect to SMTP(S) server using username and password, autodetecting the auth mechanism either PLAIN or LOGIN
        ' Upon custom server set in the config table, read the SMTP parameters about the host, port, SSL/TLS setup and credentials
        '
        Await New ExtendedSmtpClient(strSMTPHost, intSMTPPort) With {
          .EnableSsl = blnSMTPEnableSSL,
          .AuthProvider = New SmtpAuthProviderUserPass(strSMTPUser, If(Not String.IsNullOrEmpty(strSMTPPassword), Security.DESDecryptString(strSMTPPassword), String.Empty))
        }.SendAsync(mmMessage)

      ' No user or password is read, so any stored credentials are ignored for this method.
      Case "noauth"
        strSMTPHost = clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPServer")
        If Not Integer.TryParse(clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPPort"), intSMTPPort) Then intSMTPPort = 587
        If Not Boolean.TryParse(clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPStartTLS"), blnSMTPEnableSSL) Then blnSMTPEnableSSL = True

        '
        ' Connect to SMTP(S) server using no credentials, the SMTP server will figure out the user based on its configuration
        '
        Await New ExtendedSmtpClient(strSMTPHost, intSMTPPort) With {
          .EnableSsl = blnSMTPEnableSSL,
          .AuthProvider = New SmtpAuthProviderNoAuth()
        }.SendAsync(mmMessage)

      Case "msoauth2"
        strSMTPHost = clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPServer")
        If Not Integer.TryParse(clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPPort"), intSMTPPort) Then intSMTPPort = 587
        If Not Boolean.TryParse(clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPStartTLS"), blnSMTPEnableSSL) Then blnSMTPEnableSSL = True
        ' SMTPUser is the mailbox named in the XOAUTH2 login and must match the account the token
        ' was authorized for.
        strSMTPUser = clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "SMTPUser")

        ' Each provider keeps its token under its own config key, so switching methods does not
        ' load the other provider's token. A new keystore is built per send, so the token is read
        ' from the database each time.
        Dim okskBlobStorage As New IxrorioEmailOAuth2KeyStore(g_strConnectionStringIXRORIO, "SMTPMicrosoftOAuth2Token")
        Dim strAccessToken As String = Await OAuth2GetAccessToken(MicrosoftOAuth2, okskBlobStorage)

        '
        ' Connect to SMTP(S) server using OAuth2 credentials for Microsoft, using the APP registered in Azure
        '
        Await New ExtendedSmtpClient(strSMTPHost, intSMTPPort) With {
          .EnableSsl = blnSMTPEnableSSL,
          .AuthProvider = New SmtpAuthProviderXOAuth2(strSMTPUser, strAccessToken)
        }.SendAsync(mmMessage)

      ' This branch ignores SMTPServer, SMTPPort and SMTPStartTLS because the message goes through
      ' Google's REST API, not SMTP.
      Case "googleoauth2"
        '
        ' Send e-mail using Google's own REST API that needs a token refreshed from a refresh token that we exchanged with Google
        '
        Dim okskBlobStorage As New IxrorioEmailOAuth2KeyStore(g_strConnectionStringIXRORIO, "SMTPGoogleOAuth2Token")
        Dim strAccessToken As String = Await OAuth2GetAccessToken(GoogleOAuth2, okskBlobStorage)
        Await MailServiceGoogle.SendMailAsync(mmMessage, strAccessToken)

      Case Else
        ' An unrecognised method sends nothing and fails the whole call.
        Throw New ApplicationException("Invalid value for config 'SMTPAuthMethod' in IXRORIO database.")
    End Select
  End Function

  ' Fetches the OAuth2 access token, performing token refreshing as necessary
  Private Shared Async Function OAuth2GetAccessToken(oabOAuth As OAuth2ApiBase, oksKeyStore As OAuth2KeyStore) As Task(Of String)
    ' Token must be checked for Nothing before IsExpired and RefreshToken are used. A refresh
    ' happens only once the token has expired; a valid token is returned unchanged.
    If oksKeyStore.Token Is Nothing Then
      Throw New Exception("OAuth2 token is not available in the database. Please perform an OAuth2 authorization before trying to send e-mails.")
    ElseIf oksKeyStore.IsExpired Then
      If String.IsNullOrEmpty(oksKeyStore.Token.RefreshToken) Then
        Throw New Exception("OAuth2 token has expired and token refreshing is not possible. Please perform another OAuth2 authorization before trying to send e-mails.")
      Else
        ' The refreshed token replaces the keystore's token before AccessToken is read below, so
        ' the new access token is the one returned.
        oksKeyStore.Token = Await oabOAuth.RefreshTokenAsync(oksKeyStore.Token.RefreshToken)
      End If
    End If

    ' Return the OAuth2 access token
    Return oksKeyStore.Token.AccessToken
  End Function
End Class
