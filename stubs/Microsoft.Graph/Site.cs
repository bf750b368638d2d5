// Stand-in for Microsoft.Graph.Site (Microsoft Graph SDK model, not served here).
using Newtonsoft.Json;

namespace Microsoft.Graph
{
    public class Site : Entity
    {
        [JsonProperty("webUrl", NullValueHandling = NullValueHandling.Ignore)]
        public string WebUrl { get; set; }

        [JsonProperty("displayName", NullValueHandling = NullValueHandling.Ignore)]
        public string DisplayName { get; set; }
    }
}
