// Stand-in for Microsoft.Graph.TeamGuestSettings (Microsoft Graph SDK model, not served here).
using Newtonsoft.Json;

namespace Microsoft.Graph
{
    public class TeamGuestSettings
    {
        [JsonProperty("allowCreateUpdateChannels", NullValueHandling = NullValueHandling.Ignore)]
        public bool? AllowCreateUpdateChannels { get; set; }

        [JsonProperty("allowDeleteChannels", NullValueHandling = NullValueHandling.Ignore)]
        public bool? AllowDeleteChannels { get; set; }

        [JsonProperty("@odata.type", NullValueHandling = NullValueHandling.Ignore)]
        public string ODataType { get; set; }
    }
}
