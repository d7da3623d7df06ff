' Stand-in for the Qvalent PayWay client library's PayWayAPI: the members clsPaywayRequest calls. It
' reads its settings (certificate file, log folder), formats request parameters, and posts each
' request to the PayWay service at the host's setting PayWayUrl (the local web stand-in's /payway),
' logging every exchange, with the card number masked, to the log folder.
Imports System.Collections
Imports System.Configuration
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Web

Namespace Qvalent.PayWay
    Public Class PayWayAPI
        Private Shared ReadOnly Http As New HttpClient
        Private _certificateFile As String
        Private _logDirectory As String

        ''' <summary>
        ''' True once Initialise has found its client certificate file.
        ''' </summary>
        Public ReadOnly Property IsInitialised As Boolean

        ''' <summary>
        ''' Takes "name=value" settings joined by "&amp;": certificateFile (required, must exist) and
        ''' logDirectory (optional, the working folder otherwise).
        ''' </summary>
        Public Sub Initialise(settings As String)
            Dim values = HttpUtility.ParseQueryString(If(settings, ""))
            _certificateFile = values("certificateFile")
            _logDirectory = If(values("logDirectory"), ".")
            _IsInitialised = Not String.IsNullOrEmpty(_certificateFile) AndAlso File.Exists(_certificateFile)
        End Sub

        Public Function FormatRequestParameters(parameters As Hashtable) As String
            Dim pairs As New List(Of String)
            For Each key As String In parameters.Keys.Cast(Of String)().OrderBy(Function(k) k, StringComparer.Ordinal)
                pairs.Add(HttpUtility.UrlEncode(key) & "=" & HttpUtility.UrlEncode(Convert.ToString(parameters(key))))
            Next
            Return String.Join("&", pairs)
        End Function

        ''' <summary>
        ''' Sends one formatted request (a capture or a query) and returns the service's
        ''' "response.name=value&amp;..." reply.
        ''' </summary>
        Public Function ProcessCreditCard(requestText As String) As String
            If Not IsInitialised Then Throw New InvalidOperationException("PayWayAPI is not initialised")
            Dim url = ConfigurationManager.AppSettings("PayWayUrl")
            If String.IsNullOrEmpty(url) Then Throw New InvalidOperationException("The setting PayWayUrl is not set")

            Dim content As New StringContent(requestText, Encoding.UTF8, "application/x-www-form-urlencoded")
            Dim reply As String
            Using resp = Http.PostAsync(url, content).Result
                reply = resp.Content.ReadAsStringAsync().Result
                If Not resp.IsSuccessStatusCode Then Throw New IOException($"PayWay {CInt(resp.StatusCode)}: {reply}")
            End Using
            Log(requestText, reply)
            Return reply
        End Function

        Private Sub Log(requestText As String, reply As String)
            Dim values = HttpUtility.ParseQueryString(requestText)
            Dim pan = If(values("card.PAN"), "")
            If pan.Length > 4 Then requestText = requestText.Replace(pan, New String("*"c, pan.Length - 4) & pan.Substring(pan.Length - 4))
            If Not String.IsNullOrEmpty(values("card.CVN")) Then requestText = requestText.Replace("card.CVN=" & values("card.CVN"), "card.CVN=***")
            Directory.CreateDirectory(_logDirectory)
            File.AppendAllText(Path.Combine(_logDirectory, $"payway_{Date.Now:yyyyMMdd}.log"),
                               $"{Date.Now:s}{vbTab}{requestText}{vbTab}{reply}{Environment.NewLine}")
        End Sub
    End Class
End Namespace
