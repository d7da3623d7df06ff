using System;
using System.Linq;
using System.Net;
using Newtonsoft.Json.Linq;
using Rendavio;
using Xunit;

namespace CsTests
{
    /// <summary>
    /// Rendavio's Actions against the Rendavio stand-in (setting RendavioUrl): an SMS goes out as an event under the
    /// token the API key logs in for, and the service's refusals reach the caller.
    /// </summary>
    public class RendavioTests
    {
        private const string StandIn = "http://127.0.0.1:8765/rendavio";

        public RendavioTests() { TestConfig.Use(); }

        private static string NewKey(string callerId, int tokenMinutes = 60)
        {
            var key = "rendavio-" + Guid.NewGuid().ToString("N");
            var account = new JObject { ["apiKey"] = key, ["displayName"] = "Front desk", ["site"] = "Harbour", ["smsCallerId"] = callerId, ["tokenMinutes"] = tokenMinutes };
            using (var wc = new WebClient()) wc.UploadString(StandIn + "/standin/keys", account.ToString());
            return key;
        }

        private static JToken[] EventsOf(string key)
        {
            using (var wc = new WebClient())
                return JArray.Parse(wc.DownloadString(StandIn + "/standin/events")).Where(e => (string)e["apiKey"] == key).ToArray();
        }

        [Fact]
        public void SendSmsPostsTheEventWithTheLoginToken()
        {
            var key = NewKey("+61400000002");
            var body = "Zoë, your appointment is tomorrow at 9:30. " + new string('x', 100);

            new Actions(key).SendSms("client-7", "Sam", "Lee", "+61400111222", body);
            new Actions(key).SendSms("", "", "", "+61400111333", "Second");

            var events = EventsOf(key);
            Assert.Equal(2, events.Length);
            Assert.Equal(new[] { "client-7" }, events[0]["clientIds"].Select(c => (string)c));
            Assert.Equal("Sam Lee <+61400111222>", (string)events[0]["to"]);
            Assert.Equal(body, (string)events[0]["source"]);
            Assert.Equal(body.Substring(0, 120), (string)events[0]["body"]);
            Assert.Empty(events[1]["clientIds"]);
            Assert.Matches("^Bearer [0-9a-f]{32}$", (string)events[0]["authorization"]);
            // The second Actions for the same key reuses the token it logged in for.
            Assert.Equal((string)events[0]["authorization"], (string)events[1]["authorization"]);

            // Tokens that last under the ten-minute renewal margin: each request logs in again, once.
            var shortKey = NewKey("+61400000002", 5);
            new Actions(shortKey).SendSms("", "", "", "+61400111555", "Short");
            Assert.Single(EventsOf(shortKey));
        }

        [Fact]
        public void TestConnectionGivesTheUserOrNullForAnUnknownKey()
        {
            Assert.Equal("Front desk", new Actions(NewKey("+61400000003")).TestConnection());
            Assert.Null(new Actions("no-such-key").TestConnection());
        }

        [Fact]
        public void ASiteWithoutAnSmsNumberIsToldHowToSetOneUp()
        {
            var ex = Assert.Throws<ApplicationException>(() => new Actions(NewKey(null)).SendSms("", "", "", "+61400111444", "Hi"));

            Assert.Equal(Actions.NoSmsNumberMessage, ex.Message);
        }
    }
}
