/*
 * One sharing link: its details, its members, the total member count and whether it is inherited.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    public class LinkInfo : RestObject
    {
        public bool isInherited { get; set; }

        public SharingLinkinfo linkDetails { get; set; }

        public LinkMemberCollection linkMembers { get; set; }

        public int totalLinkMembersCount { get; set; }
    }
}
