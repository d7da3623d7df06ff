// Stand-in for the Brevo v3 SDK (sib_api_v3_sdk), which NuGet does not serve: the members BrevoSl calls
// (Configuration.Default.ApiKey, AccountApi.GetAccount). GetAccount asks GET {BasePath}/account with the
// stored api-key; BasePath is the appSetting "BrevoApiRoot", else the service's own address.
using System.Collections.Generic;
using System.Configuration;
using System.Net;
using System.Text;
using Newtonsoft.Json;

namespace sib_api_v3_sdk.Client
{
    public class Configuration
    {
        public static Configuration Default { get; set; } = new Configuration();

        public IDictionary<string, string> ApiKey { get; set; } = new Dictionary<string, string>();

        public string BasePath { get; set; } = ConfigurationManager.AppSettings["BrevoApiRoot"] ?? "https://api.brevo.com/v3";
    }
}

namespace sib_api_v3_sdk.Model
{
    public class GetAccount
    {
        [JsonProperty("email")] public string Email { get; set; }
        [JsonProperty("firstName")] public string FirstName { get; set; }
        [JsonProperty("lastName")] public string LastName { get; set; }
        [JsonProperty("companyName")] public string CompanyName { get; set; }
    }
}

namespace sib_api_v3_sdk.Api
{
    using sib_api_v3_sdk.Client;
    using sib_api_v3_sdk.Model;

    public class AccountApi
    {
        public Configuration Configuration { get; set; } = Configuration.Default;

        public GetAccount GetAccount()
        {
            using (var wc = new WebClient { Encoding = Encoding.UTF8 })
            {
                foreach (var kv in Configuration.ApiKey) wc.Headers.Add(kv.Key, kv.Value);
                wc.Headers.Add(HttpRequestHeader.Accept, "application/json");
                return JsonConvert.DeserializeObject<GetAccount>(wc.DownloadString(Configuration.BasePath + "/account"));
            }
        }
    }
}
