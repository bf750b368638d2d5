// Stand-in for Microsoft.Graph.Channel (Microsoft Graph SDK model, not served here).
using Newtonsoft.Json;

namespace Microsoft.Graph
{
    public class Channel : Entity
    {
        [JsonProperty("displayName", NullValueHandling = NullValueHandling.Ignore)]
        public string DisplayName { get; set; }

        [JsonProperty("description", NullValueHandling = NullValueHandling.Ignore)]
        public string Description { get; set; }

        [JsonProperty("webUrl", NullValueHandling = NullValueHandling.Ignore)]
        public string WebUrl { get; set; }
    }
}
