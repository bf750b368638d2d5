using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// A site collection the user reaches only below its root (no access to the root web); shown
    /// with the read-only site icon.
    /// </summary>
    public class RestrictedSiteVM : SiteVM
    {
        public RestrictedSiteVM()
        {
        }

        public RestrictedSiteVM(miveRenSite site, TreeItemVM parent) : base(site, parent)
        {
        }

        public override bool LimitedAccess => true;
    }
}
