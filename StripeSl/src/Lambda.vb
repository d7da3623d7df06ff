Imports System.Configuration
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' The practice's link service: it shortens the checkout links sent to patients (keeping the
''' request data under the link's key) and registers the account's Stripe webhooks, whose events
''' come back to the service as Pubnub messages. Its address is the host's setting StripeLambdaUrl.
''' </summary>
Public NotInheritable Class Lambda
    Private Shared ReadOnly BaseUrl As String = If(ConfigurationManager.AppSettings("StripeLambdaUrl"), "https://s.links.example").TrimEnd("/"c)
    Private Shared ReadOnly Http As New HttpClient

    Public Class LinkShortenReq(Of T)
        <JsonProperty("url")> Public Property Url As String
        <JsonProperty("data")> Public Property Data As T
        ''' <summary>Days the link lives.</summary>
        <JsonProperty("ttl")> Public Property Ttl As Integer
    End Class

    Public Class LinkShortenResp
        <JsonProperty("key")> Public Property Key As String
        <JsonProperty("url")> Public Property Url As String
    End Class

    Public Shared Function GetShortUrl(Of T)(req As LinkShortenReq(Of T)) As LinkShortenResp
        Return JsonConvert.DeserializeObject(Of LinkShortenResp)(Send(HttpMethod.Post, "/links", req))
    End Function

    Public Shared Sub DeleteShortUrl(key As String)
        Send(HttpMethod.Delete, "/links/" & Uri.EscapeDataString(key), Nothing)
    End Sub

    Public Shared Sub WebHooksInit(secretKey As String)
        Send(HttpMethod.Post, "/webhooks", New With {.stripeSk = secretKey})
    End Sub

    Private Shared Function Send(method As HttpMethod, path As String, body As Object) As String
        Using msg As New HttpRequestMessage(method, BaseUrl & path)
            If body IsNot Nothing Then msg.Content = New StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json")
            Using resp = Http.SendAsync(msg).Result
                Dim text = resp.Content.ReadAsStringAsync().Result
                If Not resp.IsSuccessStatusCode Then Throw New Exception($"Link service {CInt(resp.StatusCode)}: {text}")
                Return text
            End Using
        End Using
    End Function
End Class
