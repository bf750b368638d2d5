// Stand-in for Microsoft.Graph.User (Microsoft Graph SDK model, not served here).
using Newtonsoft.Json;

namespace Microsoft.Graph
{
    public class User : Entity
    {
        [JsonProperty("displayName", NullValueHandling = NullValueHandling.Ignore)]
        public string DisplayName { get; set; }

        [JsonProperty("userPrincipalName", NullValueHandling = NullValueHandling.Ignore)]
        public string UserPrincipalName { get; set; }
    }
}
