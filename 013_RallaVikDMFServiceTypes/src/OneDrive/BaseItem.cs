/*
 * Shared base for drive and item payloads: the id, name, description, eTag, web URL, creator, last
 * modifier and parent reference they all carry, with timestamps kept as raw strings.
 */
namespace RallaVik.DMF.ServiceTypes.OneDrive
{
    public class BaseItem
    {
        public string id { get; set; }

        public IdentitySet createdBy { get; set; }

        public string createdDateTime { get; set; }

        public string description { get; set; }

        public string eTag { get; set; }

        public IdentitySet lastModifiedBy { get; set; }

        public string lastModifiedDateTime { get; set; }

        public string name { get; set; }

        public ItemReference parentReference { get; set; }

        public string webUrl { get; set; }
    }
}
