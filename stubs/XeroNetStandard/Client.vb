' Stand-in for the Xero.NetStandard.OAuth2 SDK: configuration, token and the client-credentials token request.
Imports Newtonsoft.Json.Linq

Namespace Config
    Public Class XeroConfiguration
        Public Property ClientId As String
        Public Property ClientSecret As String
    End Class
End Namespace

Namespace Token
    Public Interface IXeroToken
        Property AccessToken As String
        Property ExpiresAtUtc As DateTime
    End Interface

    Public Class XeroToken
        Implements IXeroToken
        Public Property AccessToken As String Implements IXeroToken.AccessToken
        Public Property ExpiresAtUtc As DateTime Implements IXeroToken.ExpiresAtUtc
    End Class
End Namespace

Namespace Client
    Public Class XeroClient
        Private ReadOnly _config As Config.XeroConfiguration

        Public Sub New(config As Config.XeroConfiguration)
            _config = config
        End Sub

        ''' <summary>
        ''' Asks the identity endpoint for a client-credentials token; with includeScopes the Accounting
        ''' scopes that the calls use are requested by name.
        ''' </summary>
        Public Async Function RequestClientCredentialsTokenAsync(includeScopes As Boolean) As Task(Of Token.IXeroToken)
            Dim form As New Dictionary(Of String, String) From {{"grant_type", "client_credentials"}}
            If includeScopes Then form("scope") = "accounting.settings accounting.contacts accounting.transactions"
            Dim answer = JObject.Parse(Await XeroHttp.PostFormAsync($"{XeroHttp.BaseUrl()}/connect/token", form, _config.ClientId, _config.ClientSecret))
            Return New Token.XeroToken With {
                .AccessToken = CStr(answer("access_token")),
                .ExpiresAtUtc = Date.UtcNow.AddSeconds(CInt(answer("expires_in")))}
        End Function
    End Class
End Namespace
