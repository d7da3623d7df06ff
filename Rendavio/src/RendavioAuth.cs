/*
 * Keeps one JWT per instance and attaches it as a bearer header to GET, POST, multipart POST and
 * DELETE requests against the base URL. Each of these requests fetches the token through GetJwt,
 * except a POST made with useAuthHeader false. GetJwt, under a lock, logs in when no token is held
 * or when it is within ten minutes of expiry. LogIn posts the API key without a header, stores the
 * returned token and user, then compares the local clock with the server's. HttpPost turns web
 * errors into ApplicationException messages and drops the token on a 401, so the next call logs in
 * again.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using Newtonsoft.Json;

namespace Rendavio
{
    public class RendavioAuth
    {
        /// <summary>
        /// Null means not logged in; set by LogIn and cleared by InvalidateJwt or by a failed time
        /// check.
        /// </summary>
        private AuthObjectDef _authObject;
        private readonly string _apiKey;
        private readonly TimeSpan _jwtRefreshBefore = new TimeSpan(0, 10, 0);
        /// <summary>
        /// True only during LogIn's TimeOk call; while it is set, GetJwt skips the expiry renewal.
        /// </summary>
        private bool _inTimeCheck;

        public AuthObjectDef AuthObject
        {
            get
            {
                // Reading this property may itself log in or renew the token, so it can make
                // network calls and throw.
                GetJwt();
                return _authObject;
            }
        }

        public class AuthObjectDef
        {
            public string jwt { get; set; }
            public User user { get; set; }
            public class User
            {
                public string _id { get; set; }
                public string displayName { get; set; }
                public DateTime verified { get; set; }
                public string[] roles { get; set; }
                public string currentSite { get; set; }
                public DateTime jwtExpiry { get; set; }
            }
        }

        public string RendavioUrl { get; set; }

        private readonly object _authLock = new object();

        public RendavioAuth(string url, string apiKey)
        {
            RendavioUrl = url;
            _apiKey = apiKey;
        }

        public void LogIn()
        {
            var body = $"apiKey={_apiKey}";
            // Sent without an auth header so the login does not call GetJwt and recurse. A failed
            // login surfaces as an ApplicationException from HttpPost, with the body shown as
            // redacted.
            var ret = HttpPost("/login", body, "x-www-form-urlencoded", false);
            _authObject = JsonConvert.DeserializeObject<AuthObjectDef>(ret);
            // HttpGet calls GetJwt; _authObject is already set here and _inTimeCheck blocks a
            // renewal, so this does not log in again.
            bool timeOk;
            _inTimeCheck = true;
            try { timeOk = TimeOk(); } finally { _inTimeCheck = false; }
            if (!timeOk)
            {
                _authObject = null;
                throw new Exception(
                    "Time or timezone incorrect on this pc. Check your settings and retry.");
            }
        }

        public bool TimeOk()
        {
            var ret = HttpGet("/api/system/current-time");
            // The reply is split on double quotes and the fourth piece is taken as the time: for
            // {"time":"X"} the pieces are {, time, :, X and }, so index 3 is X.
            var arr = ret.Split('"');
            var cur = arr[3];
            var dt1 = DateTime.Parse(cur).ToUniversalTime();
            var dt2 = DateTime.UtcNow;
            // The two clocks may differ by just under 15 minutes either way; Duration makes the
            // check symmetric.
            return ((dt1 - dt2).Duration() < new TimeSpan(0, 15, 0));
        }

        private DateTime LocalToUtc(DateTime input)
        {
            // jwtExpiry is treated as local wall-clock time, whatever Kind the deserializer gave
            // it.
            return DateTime.SpecifyKind(input, DateTimeKind.Local).ToUniversalTime();
        }

        private string GetJwt()
        {
            // The lock is reentrant for the same thread, which lets LogIn's own HttpGet come back
            // into GetJwt.
            lock (_authLock)
            {
                if (_authObject == null)
                {
                    LogIn();
                }
                else
                {
                    var expiryUTC = LocalToUtc(_authObject.user.jwtExpiry);
                    // Renewal starts ten minutes early: with an expiry of 12:00 UTC, any call
                    // after 11:50 UTC logs in again.
                    var upliftedExpiryUTC = expiryUTC.Subtract(_jwtRefreshBefore);
                    if (DateTime.UtcNow > upliftedExpiryUTC && !_inTimeCheck) LogIn();
                }
                return _authObject != null ? _authObject.jwt : null;
            }
        }

        private void InvalidateJwt()
        {
            lock (_authLock)
            {
                _authObject = null;
            }
        }

        public string HttpGet(string uriWithoutRoot)
        {
            var uri = RendavioUrl + uriWithoutRoot;
            var responseBody = "";
            var request = WebRequest.Create(uri);
            // Unlike HttpPost, errors here are not translated. A WebException from GetResponse
            // reaches the caller, and a 401 does not clear the token.
            request.Headers.Add("authorization", "Bearer " + GetJwt());
            using (var response = request.GetResponse())
            {
                var stream = response.GetResponseStream();
                if (stream != null)
                    using (var reader = new StreamReader(stream))
                    {
                        responseBody = reader.ReadToEnd();
                        reader.Close();
                    }

                response.Close();
            }
            return responseBody;
        }

        public string HttpPost(string uriWithoutRoot, string body, string mediaType = "x-www-form-urlencoded", bool useAuthHeader = true)
        {
            try
            {
                var uri = RendavioUrl + uriWithoutRoot;
                var request = WebRequest.Create(uri);
                // LogIn passes false. With true, the token is fetched first, which may itself log
                // in.
                if (useAuthHeader) request.Headers.Add("Authorization", "Bearer " + GetJwt());
                request.ContentType = $"application/{mediaType}";
                request.Method = "POST";
                // UTF-8 keeps any non-ASCII character in the body, such as an accented name or
                // emoji in an SMS.
                var bytes = Encoding.UTF8.GetBytes(body);
                request.ContentLength = bytes.Length;

                using (var dataStream = request.GetRequestStream())
                {
                    dataStream.Write(bytes, 0, bytes.Length);
                }

                using (var response = request.GetResponse())
                {
                    using (var reader = new StreamReader(response.GetResponseStream()))
                    {
                        return reader.ReadToEnd().Trim();
                    }
                }
            }
            catch (WebException ex)
            {
                // Only HTTP error replies that carry a response are examined here; connect
                // failures and other statuses fall to the checks below.
                if (ex.Status == WebExceptionStatus.ProtocolError && ex.Response != null)
                {
                    var resp = (HttpWebResponse)ex.Response;
                    if (resp.StatusCode == HttpStatusCode.NotFound)
                    {
                        throw new ApplicationException($"Unable to find {uriWithoutRoot}");
                    }
                    // The request is not retried; the failure still reaches the caller through the
                    // throws below.
                    if (useAuthHeader && resp.StatusCode == HttpStatusCode.Unauthorized)
                    {
                        // JWT was rejected by the server - clear cache so next request re-authenticates
                        InvalidateJwt();
                    }
                    if ((int)resp.StatusCode >= 500)
                    {
                        throw new ApplicationException($"Rendavio server unavailable ({resp.StatusCode}) - please try again later");
                    }

                    using (var reader = new StreamReader(resp.GetResponseStream()))
                    {
                        var msg = reader.ReadToEnd().Trim();
                        // The login body holds the API key, so it is kept out of the exception
                        // text. For other endpoints the full body is shown. The server's reply
                        // goes into Message, which SendSms matches on.
                        var bodyToShow = (uriWithoutRoot == "/login") ? "(redacted - login credentials)" : body;
                        throw new ApplicationException($"Unable to use {uriWithoutRoot}, Response code: {resp.StatusCode}, {Environment.NewLine}Message: {msg}, {Environment.NewLine}body: {bodyToShow}");
                    }
                }

                if (ex.Status == WebExceptionStatus.ConnectFailure) throw new ApplicationException("Unable to connect to Rendavio server");

                // Any other non-protocol status, such as a timeout, is reported by its
                // WebExceptionStatus name.
                throw new ApplicationException($"Problem connecting to Rendavio server: {ex.Status}");
            }
        }

        public string HttpPostBytes(string uriWithoutRoot, string fieldName, byte[] bytes)
        {
            var uri = RendavioUrl + uriWithoutRoot;
            using (var httpClient = new HttpClient())
            {
                using (var request = new HttpRequestMessage(HttpMethod.Post, uri))
                {
                    using (var formDataContent = new MultipartFormDataContent())
                    {
                        // The bytes go as one JPEG part named by fieldName, with file name
                        // image.jpg; .Result below blocks the calling thread until the reply
                        // arrives.
                        var fileContent = new ByteArrayContent(bytes);
                        fileContent.Headers.ContentType = MediaTypeHeaderValue.Parse("image/jpeg");
                        // Quotify wraps names in double quotes, so photo becomes "photo" in the
                        // part's headers.
                        formDataContent.Add(fileContent, Quotify(fieldName), Quotify("image.jpg"));
                        request.Headers.Add("authorization", "Bearer " + GetJwt());
                        request.Content = formDataContent;

                        var res = httpClient.SendAsync(request).Result;
                        if (!res.IsSuccessStatusCode)
                        {
                            throw new Exception("Unable to send image: " + res.StatusCode);
                        }

                        var content = res.Content.ReadAsStreamAsync().Result;
                        using (var reader = new StreamReader(content))
                        {
                            return reader.ReadToEnd().Trim();
                        }
                    }
                }
            }
        }

        private string Quotify(string s)
        {
            return $"\"{s}\"";
        }

        public void HttpDelete(string uriWithoutRoot)
        {
            var uri = RendavioUrl + uriWithoutRoot;
            var request = WebRequest.Create(uri);
            request.Headers.Add("authorization", "Bearer " + GetJwt());
            request.Method = "DELETE";
            using (var response = (HttpWebResponse)request.GetResponse())
            {
                // Any status outside 200 to 299 that reaches this check throws, with the code in
                // the message.
                if ((int)response.StatusCode >= 200 &&
                    (int)response.StatusCode <= 299) return;
                throw new Exception("Delete response code: " + response.StatusCode);
            }
        }
    }
}
