using System;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace RallaVik.DMF.ServiceTypes
{
    /// <summary>
    /// The choices of the sharing link window, sent to the local service to create the link.
    /// </summary>
    [DataContract]
    public class SharingOptions
    {
        [DataMember] public bool AllowEditing { get; set; }
        [DataMember] public bool BlockDownload { get; set; }
        [DataMember] public DateTime? ExpirationDate { get; set; }
        [DataMember] public bool OrganizationOnly { get; set; }
        [DataMember] public bool AllowAnonymousAccess { get; set; }
        [DataMember] public bool RestrictShareMembership { get; set; }

        /// <summary>
        /// The "settings" JSON of a ShareLink request, which the service writes in as this text:
        /// linkKind is SharePoint's SharingLinkKind (2/3 organization view/edit, 4/5 anyone
        /// view/edit, 6 specific people), role 1 view, 2 edit, 7 view without download.
        /// </summary>
        public override string ToString()
        {
            var linkKind = RestrictShareMembership ? 6 : (AllowAnonymousAccess ? 4 : 2) + (AllowEditing ? 1 : 0);
            return new JObject
            {
                ["linkKind"] = linkKind,
                ["role"] = AllowEditing ? 2 : BlockDownload ? 7 : 1,
                ["restrictShareMembership"] = RestrictShareMembership,
                ["expiration"] = ExpirationDate?.ToUniversalTime().ToString("o")
            }.ToString(Formatting.None);
        }
    }
}
