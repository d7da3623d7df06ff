// Stand-in for the PubnubApi SDK's Pubnub client: publish posts a message to a channel of the relay,
// subscribe long-polls the relay with the last timetoken on a background thread and hands every message
// and connection change to the added listeners.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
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

        internal void RunSubscription(string[] channels)
        {
            var path = $"subscribe/{Uri.EscapeDataString(_config.SubscribeKey)}/{string.Join(",", channels.Select(Uri.EscapeDataString))}";
            var uuid = Uri.EscapeDataString(_config.UserId.ToString());
            string timetoken = "0";
            bool connected = false, hadError = false;
            while (true)
            {
                try
                {
                    var answer = JObject.Parse(Request("GET", $"{path}?timetoken={timetoken}&uuid={uuid}", null, 60000));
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
                catch (Exception ex) when (!(ex is ThreadAbortException))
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
                    Thread.Sleep(1000);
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
            new Thread(() => _pubnub.RunSubscription(channels)) { IsBackground = true, Name = "PubnubSubscribe" }.Start();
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
