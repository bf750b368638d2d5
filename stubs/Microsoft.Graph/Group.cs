// Stand-in for Microsoft.Graph.Group (Microsoft Graph SDK model, not served here).
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Microsoft.Graph
{
    public class Group : Entity
    {
        [JsonProperty("displayName", NullValueHandling = NullValueHandling.Ignore)]
        public string DisplayName { get; set; }

        [JsonProperty("mailNickname", NullValueHandling = NullValueHandling.Ignore)]
        public string MailNickname { get; set; }

        [JsonProperty("description", NullValueHandling = NullValueHandling.Ignore)]
        public string Description { get; set; }

        [JsonProperty("visibility", NullValueHandling = NullValueHandling.Ignore)]
        public string Visibility { get; set; }

        [JsonProperty("groupTypes", NullValueHandling = NullValueHandling.Ignore)]
        public IEnumerable<string> GroupTypes { get; set; }

        [JsonProperty("mailEnabled", NullValueHandling = NullValueHandling.Ignore)]
        public bool? MailEnabled { get; set; }

        [JsonProperty("securityEnabled", NullValueHandling = NullValueHandling.Ignore)]
        public bool? SecurityEnabled { get; set; }
    }
}
