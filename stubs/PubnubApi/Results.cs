// Stand-in for the PubnubApi SDK's result and status types that PubnubSl reads.
using System;

namespace PubnubApi
{
    /// <summary>
    /// Only three of the SDK's many categories exist here. A status whose category is never set,
    /// such as the one from publish, therefore reads as PNConnectedCategory, the first member,
    /// where the SDK reports a category of its own.
    /// </summary>
    public enum PNStatusCategory
    {
        PNConnectedCategory,
        PNReconnectedCategory,
        PNNetworkIssuesCategory
    }

    public class PNErrorData
    {
        public PNErrorData(string information, Exception throwable) { Information = information; Throwable = throwable; }
        public string Information { get; }
        public Exception Throwable { get; }
    }

    public class PNStatus
    {
        public PNStatusCategory Category { get; internal set; }
        public bool Error { get; internal set; }
        public PNErrorData ErrorData { get; internal set; }
    }

    public class PNMessageResult<T>
    {
        public T Message { get; internal set; }
        public string Channel { get; internal set; }
        public long Timetoken { get; internal set; }
    }

    public class PNPublishResult
    {
        public long Timetoken { get; internal set; }
    }

    public class PNPublishResultExt
    {
        internal readonly Action<PNPublishResult, PNStatus> Callback;
        public PNPublishResultExt(Action<PNPublishResult, PNStatus> callback) { Callback = callback; }
    }

    public abstract class SubscribeCallback
    {
        internal abstract void OnMessage(Pubnub pubnub, PNMessageResult<object> message);
        internal abstract void OnStatus(Pubnub pubnub, PNStatus status);
    }

    public class SubscribeCallbackExt : SubscribeCallback
    {
        private readonly Action<Pubnub, PNMessageResult<object>> _message;
        private readonly Action<Pubnub, PNStatus> _status;

        public SubscribeCallbackExt(Action<Pubnub, PNMessageResult<object>> messageCallback, Action<Pubnub, PNStatus> statusCallback)
        {
            _message = messageCallback;
            _status = statusCallback;
        }

        internal override void OnMessage(Pubnub pubnub, PNMessageResult<object> message) { _message?.Invoke(pubnub, message); }
        internal override void OnStatus(Pubnub pubnub, PNStatus status) { _status?.Invoke(pubnub, status); }
    }
}
