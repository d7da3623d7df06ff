' Stand-in for the Xero.NetStandard.OAuth2 SDK (not served by NuGet here). It sends each call over HTTP to
' the Xero API under the address in the appSettings key "XeroBaseUrl"; the scripts and configs point that
' at the local web stand-in (stubs/web/handlers/xero.py). Token requests go to {base}/connect/token and
' Accounting calls to {base}/api.xro/2.0/.
Imports System.Configuration
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Friend Module XeroHttp
    Private ReadOnly _http As New HttpClient()

    Friend Function BaseUrl() As String
        Return If(ConfigurationManager.AppSettings("XeroBaseUrl"), "http://127.0.0.1:8765/xero").TrimEnd("/"c)
    End Function

    Friend Async Function SendAsync(Of T)(method As HttpMethod, path As String, accessToken As String, xeroTenantId As String,
                                          Optional body As Object = Nothing, Optional ifModifiedSince As DateTime? = Nothing) As Task(Of T)
        Using req As New HttpRequestMessage(method, $"{BaseUrl()}/api.xro/2.0/{path}")
            req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
            req.Headers.Add("xero-tenant-id", If(xeroTenantId, ""))
            req.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            If ifModifiedSince.HasValue Then req.Headers.IfModifiedSince = ifModifiedSince.Value
            If body IsNot Nothing Then
                req.Content = New StringContent(JsonConvert.SerializeObject(body, Settings), Text.Encoding.UTF8, "application/json")
            End If
            Return JsonConvert.DeserializeObject(Of T)(Await ReadAsync(Await _http.SendAsync(req)), Settings)
        End Using
    End Function

    Friend Async Function PostFormAsync(url As String, form As Dictionary(Of String, String), basicUser As String, basicPassword As String) As Task(Of String)
        Using req As New HttpRequestMessage(HttpMethod.Post, url)
            req.Headers.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes($"{basicUser}:{basicPassword}")))
            req.Content = New FormUrlEncodedContent(form)
            Return Await ReadAsync(Await _http.SendAsync(req))
        End Using
    End Function

    Private Async Function ReadAsync(resp As HttpResponseMessage) As Task(Of String)
        Using resp
            Dim text = Await resp.Content.ReadAsStringAsync()
            ' A failed call throws HttpRequestException with the status and response body, where
            ' the SDK raises its own ApiException.
            If Not resp.IsSuccessStatusCode Then
                Throw New HttpRequestException($"Xero answered {CInt(resp.StatusCode)} {resp.ReasonPhrase}: {text}")
            End If
            Return text
        End Using
    End Function

    Friend ReadOnly Settings As New JsonSerializerSettings With {
        .NullValueHandling = NullValueHandling.Ignore,
        .Converters = New List(Of JsonConverter) From {New Converters.StringEnumConverter()}}
End Module
