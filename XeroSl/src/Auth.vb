' Returns a client-credentials access token for a client id and secret pair. A cached token from a
' shared list is reused until it has less than two minutes left; after that a fresh token is
' requested and cached in its place.
Imports Xero.NetStandard.OAuth2.Client
Imports Xero.NetStandard.OAuth2.Config
Imports Xero.NetStandard.OAuth2.Token

Public Class Auth
    Private Class TokenCacheItem
        Public Property ClientId As String
        Public Property ClientSecret As String
        Public Property XeroToken As IXeroToken
        Sub New(clientId As String,
                clientSecret As String,
                xeroToken As IXeroToken)
            Me.ClientId = clientId
            Me.ClientSecret = clientSecret
            Me.XeroToken = xeroToken
        End Sub
        ''' <summary>
        ''' This is negative once the token has expired, which also falls below the renewal margin.
        ''' </summary>
        Public Function TimeRemaining() As TimeSpan
            Return Me.XeroToken.ExpiresAtUtc - Date.UtcNow()
        End Function
    End Class
    ''' <summary>
    ''' Holds at most one entry per id/secret pair, because a renewed token replaces the old entry
    ''' rather than being added beside it.
    ''' </summary>
    Shared _tokenCache As New List(Of TokenCacheItem)

    Shared _minTimeRemaining = New TimeSpan(0, 2, 0)
    Public Shared Function GetToken(clientId As String, clientSecret As String) As String

        Dim tc As TokenCacheItem = (From tci In _tokenCache
                                    Where tci.ClientId = clientId AndAlso tci.ClientSecret = clientSecret).FirstOrDefault()

        ' For example, a token expiring in 90 seconds is under the 2-minute margin, so it is
        ' renewed before a caller could receive one that lapses mid-request.
        If tc Is Nothing OrElse tc.TimeRemaining() < _minTimeRemaining Then
            Dim config = New XeroConfiguration() With {
                    .ClientId = clientId,
                    .ClientSecret = clientSecret}
            Dim client = New XeroClient(config)
            Dim xToken = AsyncHelper.RunSync(Function() client.RequestClientCredentialsTokenAsync(True))
            If tc IsNot Nothing Then
                _tokenCache.Remove(tc)
            End If
            tc = New TokenCacheItem(clientId, clientSecret, xToken)
            _tokenCache.Add(tc)
        End If
        Return tc.XeroToken.AccessToken
    End Function
End Class
