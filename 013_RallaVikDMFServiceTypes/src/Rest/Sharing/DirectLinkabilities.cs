/*
 * Whether external or internal principals can be added directly, and whether access can be
 * requested.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    public class DirectLinkabilities : RestObject
    {
        public LinkAbility canAddExternalPrincipal { get; set; }

        public LinkAbility canAddInternalPrincipal { get; set; }

        public LinkAbility canRequestGrantAccess { get; set; }
    }
}
