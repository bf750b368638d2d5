// Stand-in for Microsoft.Graph.Team (Microsoft Graph SDK model, not served here).
using Newtonsoft.Json;

namespace Microsoft.Graph
{
    public class Team : Entity
    {
        [JsonProperty("displayName", NullValueHandling = NullValueHandling.Ignore)]
        public string DisplayName { get; set; }

        [JsonProperty("webUrl", NullValueHandling = NullValueHandling.Ignore)]
        public string WebUrl { get; set; }

        [JsonProperty("guestSettings", NullValueHandling = NullValueHandling.Ignore)]
        public TeamGuestSettings GuestSettings { get; set; }
    }
}
