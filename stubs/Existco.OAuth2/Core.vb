' Stand-in for the Existco.OAuth2.Core namespace of the maker's OAuth2 library, which no registry
' serves: only the members that SmtpEmail.vb calls. Token endpoints come from appSettings, so that
' they can point at a local stand-in; their defaults are the providers' own addresses.
Imports System.Configuration
Imports Newtonsoft.Json.Linq

Namespace Core

    ''' <summary>An OAuth2 token as the provider's token endpoint hands it out.</summary>
    Public Class OAuth2Token
        Public Property AccessToken As String
        Public Property RefreshToken As String
        ' UTC time at which AccessToken stops being valid
        Public Property ExpiresAt As DateTime
    End Class

    ''' <summary>Keeps one token; subclasses say where it is loaded from and saved to.</summary>
    Public MustInherit Class OAuth2KeyStore
        Protected m_oatToken As OAuth2Token
        Private m_blnLoaded As Boolean

        Protected Overridable Sub LoadToken()
        End Sub

        Protected Overridable Sub SaveToken()
        End Sub

        ' Loaded on first read; saved each time it is set
        Public Property Token As OAuth2Token
            Get
                If Not m_blnLoaded Then
                    LoadToken()
                    m_blnLoaded = True
                End If
                Return m_oatToken
            End Get
            Set(value As OAuth2Token)
                m_oatToken = value
                m_blnLoaded = True
                SaveToken()
            End Set
        End Property

        Public ReadOnly Property IsExpired As Boolean
            Get
                Return Token IsNot Nothing AndAlso Token.ExpiresAt <= DateTime.UtcNow
            End Get
        End Property
    End Class

    ''' <summary>A provider's token endpoint, used to refresh tokens.</summary>
    Public MustInherit Class OAuth2ApiBase
        Public Property ClientID As String
        Public Property RedirectUri As String
        Public Property Scope As String

        Protected MustOverride ReadOnly Property TokenEndpoint As String

        Protected Overridable Sub AddRefreshFields(fields As Dictionary(Of String, String))
        End Sub

        Protected Shared Function Setting(strName As String, strDefault As String) As String
            Dim strValue As String = ConfigurationManager.AppSettings(strName)
            Return If(String.IsNullOrEmpty(strValue), strDefault, strValue)
        End Function

        ' Posts the refresh_token grant and returns the new token; the old refresh token is kept
        ' when the answer carries none.
        Public Async Function RefreshTokenAsync(strRefreshToken As String) As Task(Of OAuth2Token)
            Dim fields As New Dictionary(Of String, String) From {
                {"client_id", ClientID},
                {"grant_type", "refresh_token"},
                {"refresh_token", strRefreshToken},
                {"redirect_uri", RedirectUri},
                {"scope", Scope}}
            AddRefreshFields(fields)
            Using client As New HttpClient()
                Using response As HttpResponseMessage = Await client.PostAsync(TokenEndpoint, New FormUrlEncodedContent(fields))
                    Dim strBody As String = Await response.Content.ReadAsStringAsync()
                    If Not response.IsSuccessStatusCode Then
                        Throw New Exception("OAuth2 token refresh failed: " & CInt(response.StatusCode) & " " & strBody)
                    End If
                    Dim json As JObject = JObject.Parse(strBody)
                    Return New OAuth2Token With {
                        .AccessToken = CStr(json("access_token")),
                        .RefreshToken = If(CStr(json("refresh_token")), strRefreshToken),
                        .ExpiresAt = DateTime.UtcNow.AddSeconds(If(CType(json("expires_in"), Integer?), 3600))}
                End Using
            End Using
        End Function
    End Class

    Public Class OAuth2Microsoft
        Inherits OAuth2ApiBase
        Public Property Tenant As String

        Protected Overrides ReadOnly Property TokenEndpoint As String
            Get
                Return String.Format(Setting("Existco.OAuth2.MicrosoftTokenEndpoint", "https://login.microsoftonline.com/{0}/oauth2/v2.0/token"), Tenant)
            End Get
        End Property
    End Class

    Public Class OAuth2Google
        Inherits OAuth2ApiBase
        Public Property ClientSecret As String

        Protected Overrides ReadOnly Property TokenEndpoint As String
            Get
                Return Setting("Existco.OAuth2.GoogleTokenEndpoint", "https://oauth2.googleapis.com/token")
            End Get
        End Property

        Protected Overrides Sub AddRefreshFields(fields As Dictionary(Of String, String))
            fields.Add("client_secret", ClientSecret)
        End Sub
    End Class

End Namespace
