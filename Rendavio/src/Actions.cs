/*
 * Sends calls to the service through a RendavioAuth shared per base URL and API key, so one login
 * token serves every instance made with the same pair. SendSms builds an anonymous payload,
 * serializes it with JsonSerialize and posts it with the bearer token. TestConnection does an
 * authenticated read and returns the user's display name. OpenClientRecord needs no instance and
 * no login.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Rendavio
{
    /// <summary>
    /// Entry point for calls to the service; instances made with the same URL and API key share one
    /// RendavioAuth, so one token is reused.
    /// </summary>
    public class Actions
    {
        /// <summary>
        /// Keyed by base URL and API key joined with a bar, so test and live servers get separate
        /// entries even for the same key.
        /// </summary>
        private static readonly ConcurrentDictionary<string, RendavioAuth> AuthCache = new ConcurrentDictionary<string, RendavioAuth>();
        private readonly RendavioAuth _rendavioAuth;

        public const string NoSmsNumberMessage = "Rendavio has no default SMS number - in Rendavio, go to Communication > Call settings and set the default SMS caller ID";

        public Actions(string apiKey, bool testMode = false)
        {
            var uri = GetUri(testMode);
            // GetOrAdd may run the factory more than once under contention, but only one
            // RendavioAuth is kept; construction does no network work.
            _rendavioAuth = AuthCache.GetOrAdd(uri + "|" + apiKey, _ => new RendavioAuth(uri, apiKey));
        }

        private static string GetUri(bool testMode)
        {
            return testMode
                ? System.Configuration.ConfigurationManager.AppSettings["RendavioTestUrl"] ?? "http://172.16.1.22:3000"
                : System.Configuration.ConfigurationManager.AppSettings["RendavioUrl"] ?? "https://app.rendavio.example";
        }

        public static void OpenClientRecord(string clientId, bool testMode = false)
        {
            var uri = GetUri(testMode);
            // No login happens here; the page URL is handed to Process.Start, which opens it with
            // the default handler.
            Process.Start($"{uri}/clients/{clientId}");
        }

        public void SendSms(string clientId, string knownAs, string lastName, string number, string body)
        {
            // An empty or null clientId becomes an empty array rather than one empty id. source
            // keeps the whole text while body is cut to 120 characters, so a 150-character message
            // sends all 150 in source and the first 120 in body. A null body leaves both out,
            // because JsonSerialize drops nulls.
            var payload = new
            {
                clientIds = string.IsNullOrEmpty(clientId)
                    ? new string[] { }
                    : new[] { clientId },
                contentType = "sms",
                source = body,
                eventType = "send",
                body = Truncate(body, 120),
                assignedTo = "Needs Admin Triage",
                to = FormatTo(knownAs, lastName, number)
            };

            var postData = JsonSerialize(payload);

            try
            {
                _rendavioAuth.HttpPost("/api/events", postData, "json", useAuthHeader: true);
            }
            catch (ApplicationException ex) when (ex.Message.Contains("No default SMS CallerId"))
            {
                // HttpPost puts the server's reply text into its exception message, so matching on
                // it turns the missing caller ID case into guidance for the user; other failures
                // pass through unchanged.
                throw new ApplicationException(NoSmsNumberMessage);
            }
        }

        public string TestConnection()
        {
            try
            {
                // Any successful call proves the connection. Reading AuthObject afterwards may
                // renew the token. Any exception, including a failed login or time check, yields
                // null.
                _rendavioAuth.HttpGet("/api/sites");
                return _rendavioAuth.AuthObject.user.displayName;
            }
            catch (Exception)
            {
                return null;
            }
        }

        private static string JsonSerialize(object obj)
        {
            var serializerSettings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
                ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
                Formatting = Formatting.None,
                Converters = new List<JsonConverter>
                {
                    new IsoDateTimeConverter
                    {
                        DateTimeFormat = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffK"
                    }
                }
            };
            return JsonConvert.SerializeObject(obj, serializerSettings);
        }

        private string FormatTo(string knownAs, string lastName, string number)
        {
            // Null parts render as empty, so knownAs null, lastName Smith and number 0123 give "
            // Smith <0123>".
            return $"{knownAs} {lastName} <{number}>";
        }

        private static string Truncate(string value, int maxLength)
        {
            if (string.IsNullOrEmpty(value)) return value;
            return value.Length <= maxLength ? value : value.Substring(0, maxLength);
        }
    }
}
