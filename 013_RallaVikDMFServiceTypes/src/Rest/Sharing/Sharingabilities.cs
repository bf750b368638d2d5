/*
 * Sharing capabilities grouped by link kind (anonymous, organization and specific-people links),
 * plus direct sharing.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    public class Sharingabilities : RestObject
    {
        public Linkabilities anonymousLinkAbilities { get; set; }

        public DirectLinkabilities directSharingAbilities { get; set; }

        public Linkabilities organizationLinkAbilities { get; set; }

        public Linkabilities peopleSharingLinkAbilities { get; set; }
    }
}
