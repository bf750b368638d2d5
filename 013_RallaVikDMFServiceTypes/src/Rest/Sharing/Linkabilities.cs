/*
 * Capabilities for one kind of sharing link: getting and managing edit or read links, external
 * users, password protection and restricted view. Its expiration entry also carries a default day
 * count.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    public class Linkabilities : RestObject
    {
        public LinkAbility canGetEditLink { get; set; }

        public LinkAbility canGetReadLink { get; set; }

        public LinkAbility canHaveExternalUsers { get; set; }

        public LinkAbility canManageEditLink { get; set; }

        public LinkAbility canManageReadLink { get; set; }

        public Linkexpiration linkExpiration { get; set; }

        public LinkAbility passwordProtected { get; set; }

        public LinkAbility supportsRestrictedView { get; set; }
    }
}
