// Stand-in for the PubnubApi SDK's Pubnub client: publish posts a message to a channel of the relay,
// subscribe long-polls the relay with the last timetoken (asynchronously, so no thread waits on it) and
// hands every message and connection change to the added listeners.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace PubnubApi
{
    public class Pubnub
    {
        private readonly PNConfiguration _config;
        private readonly List<SubscribeCallback> _listeners = new List<SubscribeCallback>();

        public Pubnub(PNConfiguration config) { _config = config; }

        public void AddListener(SubscribeCallback listener)
        {
            lock (_listeners) _listeners.Add(listener);
        }

        public SubscribeOperation<T> Subscribe<T>() { return new SubscribeOperation<T>(this); }

        public PublishOperation Publish() { return new PublishOperation(this); }

        internal string Url(string path)
        {
            return $"{(_config.Secure ? "https" : "http")}://{_config.Origin.TrimEnd('/')}/{path}";
        }

        internal string Request(string method, string path, string body, int timeoutMs)
        {
            var req = (HttpWebRequest)WebRequest.Create(Url(path));
            req.Method = method;
            req.Timeout = timeoutMs;
            req.ReadWriteTimeout = timeoutMs;
            req.Proxy = null;
            if (body != null)
            {
                var data = Encoding.UTF8.GetBytes(body);
                req.ContentType = "application/json";
                req.ContentLength = data.Length;
                using (var s = req.GetRequestStream()) s.Write(data, 0, data.Length);
            }
            using (var resp = (HttpWebResponse)req.GetResponse())
            using (var reader = new StreamReader(resp.GetResponseStream(), Encoding.UTF8))
                return reader.ReadToEnd();
        }

        internal void Notify(Action<SubscribeCallback> action)
        {
            SubscribeCallback[] listeners;
            lock (_listeners) listeners = _listeners.ToArray();
            foreach (var l in listeners) action(l);
        }

        internal PNConfiguration Config => _config;

        internal async Task RunSubscriptionAsync(string[] channels)
        {
            var path = $"subscribe/{Uri.EscapeDataString(_config.SubscribeKey)}/{string.Join(",", channels.Select(Uri.EscapeDataString))}";
            var uuid = Uri.EscapeDataString(_config.UserId.ToString());
            string timetoken = "0";
            bool connected = false, hadError = false;
            using (var http = new HttpClient(new HttpClientHandler { UseProxy = false }) { Timeout = TimeSpan.FromSeconds(60) })
            {
                while (true)
                {
                    JObject answer;
                    try
                    {
                        answer = JObject.Parse(await http.GetStringAsync(Url($"{path}?timetoken={timetoken}&uuid={uuid}")).ConfigureAwait(false));
                    }
                    catch (Exception ex)
                    {
                        if (!hadError)
                        {
                            hadError = true;
                            Notify(l => l.OnStatus(this, new PNStatus
                            {
                                Category = PNStatusCategory.PNNetworkIssuesCategory,
                                Error = true,
                                ErrorData = new PNErrorData(ex.Message, ex)
                            }));
                        }
                        await Task.Delay(1000).ConfigureAwait(false);
                        continue;
                    }
                    timetoken = (string)answer["timetoken"];
                    if (!connected || hadError)
                    {
                        var category = connected ? PNStatusCategory.PNReconnectedCategory : PNStatusCategory.PNConnectedCategory;
                        connected = true;
                        hadError = false;
                        Notify(l => l.OnStatus(this, new PNStatus { Category = category }));
                    }
                    foreach (var m in answer["messages"])
                    {
                        var value = m["message"];
                        var result = new PNMessageResult<object>
                        {
                            Message = value.Type == JTokenType.String ? (object)(string)value : value,
                            Channel = (string)m["channel"],
                            Timetoken = long.Parse((string)m["timetoken"])
                        };
                        Notify(l => l.OnMessage(this, result));
                    }
                }
            }
        }
    }

    public class SubscribeOperation<T>
    {
        private readonly Pubnub _pubnub;
        private string[] _channels = new string[0];

        internal SubscribeOperation(Pubnub pubnub) { _pubnub = pubnub; }

        public SubscribeOperation<T> Channels(string[] channels)
        {
            _channels = channels;
            return this;
        }

        public void Execute()
        {
            var channels = _channels;
            // Each call starts its own endless polling loop for just these channels, and nothing
            // here stops it. The SDK instead keeps one subscription that further calls join and
            // that can be unsubscribed.
            Task.Run(() => _pubnub.RunSubscriptionAsync(channels));
        }
    }

    public class PublishOperation
    {
        private readonly Pubnub _pubnub;
        private string _channel;
        private object _message;

        internal PublishOperation(Pubnub pubnub) { _pubnub = pubnub; }

        public PublishOperation Channel(string channel)
        {
            _channel = channel;
            return this;
        }

        public PublishOperation Message(object message)
        {
            _message = message;
            return this;
        }

        /// <summary>
        /// Unlike the SDK, whose Execute returns at once and calls the callback later on another
        /// thread, this blocks the caller for the whole POST (up to 15 seconds). It then calls the
        /// callback on the caller's own thread, with a null result when the request failed.
        /// </summary>
        public void Execute(PNPublishResultExt callback)
        {
            var c = _pubnub.Config;
            PNPublishResult result = null;
            var status = new PNStatus();
            try
            {
                var answer = JObject.Parse(_pubnub.Request("POST",
                    $"publish/{Uri.EscapeDataString(c.PublishKey)}/{Uri.EscapeDataString(c.SubscribeKey)}/{Uri.EscapeDataString(_channel)}",
                    JsonConvert.SerializeObject(_message), 15000));
                result = new PNPublishResult { Timetoken = long.Parse((string)answer["timetoken"]) };
            }
            catch (Exception ex)
            {
                status.Error = true;
                status.ErrorData = new PNErrorData(ex.Message, ex);
            }
            callback.Callback(result, status);
        }
    }
}
