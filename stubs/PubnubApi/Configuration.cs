// Stand-in for the PubnubApi SDK's configuration types (PNConfiguration, UserId): keys, the relay's
// origin and whether it is reached over TLS.
namespace PubnubApi
{
    public class UserId
    {
        private readonly string _value;
        public UserId(string value) { _value = value; }
        public override string ToString() { return _value; }
    }

    public class PNConfiguration
    {
        public PNConfiguration(UserId userId) { UserId = userId; }
        public UserId UserId { get; }
        public string PublishKey { get; set; }
        public string SubscribeKey { get; set; }
        /// <summary>Host[:port] of the relay, optionally followed by a path.</summary>
        public string Origin { get; set; }
        public bool Secure { get; set; }
    }
}
