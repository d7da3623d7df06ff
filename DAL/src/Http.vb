' Wraps HttpWebRequest for JSON web calls. Every request method first forces TLS 1.2 through
' InitSslTlsWin7, then adds any optional raw header lines. Get and GetList read the body through
' GetString and deserialize it with Newtonsoft.Json. PostToObject deserializes the reply that
' PostToJson gets from a POST or PUT, and PostToJson puts any server error body into the message
' of the exception it throws. GetExternalIpAddress returns a fallback text instead of throwing.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json

Public Class Http
    Public Enum PostTypes
        [POST]
        [PUT]
    End Enum

    ''' <summary>
    ''' Forces HttpWebRequest to use TLS1.2
    ''' </summary>
    Public Shared Sub InitSslTlsWin7()
        ' These ServicePointManager settings apply to the whole process, so every later request
        ' uses them, not only requests made by this class.
        ServicePointManager.Expect100Continue = True
        ' Assigning rather than OR-ing replaces any other enabled protocols, leaving TLS 1.2 as
        ' the only choice.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 ' Force TLS1.2
    End Sub

    ''' <summary>
    ''' Get from the specified URL and deserialize back to a typed object.
    ''' </summary>
    Public Shared Function [Get](Of T)(url As String, Optional headers As List(Of String) = Nothing) As T
        Dim json = GetString(url, headers)
        Return JsonConvert.DeserializeObject(Of T)(json)
    End Function

    Public Shared Function GetList(Of T)(url As String) As List(Of T)
        ' Unlike Get, GetList takes no headers, so it cannot send authentication or other custom
        ' headers.
        Dim json = GetString(url)
        Return JsonConvert.DeserializeObject(Of List(Of T))(json)
    End Function

    Public Shared Function GetString(url As String, Optional headers As List(Of String) = Nothing) As String
        InitSslTlsWin7()

        Dim request = CType(WebRequest.Create(url), HttpWebRequest)
        ' Gzip or deflate replies are decompressed before the reader sees them, so ReadToEnd
        ' returns plain text.
        request.AutomaticDecompression = DecompressionMethods.Deflate Or DecompressionMethods.GZip
        ' Each entry must be a whole "Name: value" line, because WebHeaderCollection.Add(String)
        ' parses it; an entry without a colon throws ArgumentException.
        If headers IsNot Nothing Then headers.ForEach(Sub(header) request.Headers.Add(header))

        Dim ret As String
        Using response = CType(request.GetResponse(), HttpWebResponse)
            Using stream = response.GetResponseStream
                Using reader = New StreamReader(stream)
                    ret = reader.ReadToEnd()
                End Using
            End Using
        End Using
        Return ret
    End Function

    Public Shared Function PostToObject(Of T)(url As String, data As Object, Optional headers As List(Of String) = Nothing, Optional postType As PostTypes = PostTypes.POST) As T
        Dim json = PostToJson(data, url, headers, postType)
        Return JsonConvert.DeserializeObject(Of T)(json)
    End Function

    Public Shared Function PostToJson(data As Object, url As String, Optional headers As List(Of String) = Nothing, Optional postType As PostTypes = PostTypes.POST) As String
        InitSslTlsWin7()
        Dim jsonAsBytes As Object
        Dim contentType = "application/json"

        ' A String argument is sent unchanged as JSON that is already serialized. Any other object
        ' is serialized indented, with null properties left out. Data must not be Nothing, because
        ' GetType is called on it.
        Dim json = If(data.GetType.Name = "String", data, JsonConvert.SerializeObject(data, Formatting.Indented, New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Ignore}))
        jsonAsBytes = Text.Encoding.UTF8.GetBytes(json)

        Dim request = WebRequest.Create(url)
        ' The length is the UTF-8 byte count, not the character count. For example, "é" is one
        ' character but two bytes.
        request.ContentLength = jsonAsBytes.Length
        request.ContentType = contentType
        request.Method = If(postType = PostTypes.POST, "POST", "PUT")
        If headers IsNot Nothing Then headers.ForEach(Sub(header) request.Headers.Add(header))
        Dim ret As String
        Using reqStream = request.GetRequestStream
            reqStream.Write(jsonAsBytes, 0, jsonAsBytes.Length)
            ' The body must be fully written and the request stream closed before GetResponse, or
            ' the request is not complete.
            reqStream.Close()
            Try
                Using respStream = request.GetResponse().GetResponseStream
                    Using reader As StreamReader = New StreamReader(respStream)
                        ret = reader.ReadToEnd()
                    End Using
                End Using
            Catch ex As WebException
                Dim message = ex.Message
                ' Response is Nothing when no HTTP reply arrived, for example on a timeout, and
                ' then only the exception text is used.
                Using respStream = ex?.Response?.GetResponseStream
                    If respStream IsNot Nothing Then
                        Using reader As StreamReader = New StreamReader(respStream)
                            Dim errorText As String = reader.ReadToEnd()
                            message &= String.Format("; {0}", errorText)
                        End Using
                    End If
                End Using
                ' A plain Exception is thrown, so callers lose the WebException status and get a
                ' text like "...(400) Bad Request.; {server body}".
                Throw New Exception(message)
            End Try
        End Using

        Return ret
    End Function

    Public Shared Sub Delete(url As String, Optional headers As List(Of String) = Nothing)
        InitSslTlsWin7()

        Dim request = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "DELETE"
        If headers IsNot Nothing Then headers.ForEach(Sub(header) request.Headers.Add(header))

        Using response = CType(request.GetResponse(), HttpWebResponse)
            ' A status code of 300 or higher is reported by throwing an exception whose message is
            ' the response body.
            If CInt(response.StatusCode) >= 300 Then
                Using stream = response.GetResponseStream
                    Using reader = New StreamReader(stream)
                        Dim x = reader.ReadToEnd()
                        Throw New Exception(x)
                    End Using
                End Using
            End If
        End Using

    End Sub

    Public Shared Function GetExternalIpAddress() As String
        Try
            ' The service returns the address as plain text ending in a newline, which is why the
            ' result is trimmed.
            Dim url As New Uri("https://icanhazip.com/") ' Other options: https://ipinfo.io/ip, https://www.ipify.org/, https://api.ipify.org
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "GET"

            Dim responseContent As String
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream())
                    responseContent = reader.ReadToEnd()
                End Using
                response.Close()
            End Using

            Return responseContent.Trim()

        Catch ex As Exception
            ' Every failure returns this fixed text instead of throwing, so a caller must compare
            ' against it to detect an error.
            Return "Unable to determine ip address"

        End Try
    End Function

End Class
