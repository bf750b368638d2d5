using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>A favourite site collection (possibly a Teams or personal site) known only by name and URL.</summary>
    public class LiteFavouriteSiteVM : SlimTreeItemVM
    {
        public LiteFavouriteSiteVM()
        {
        }

        public LiteFavouriteSiteVM(string name, string path) : base(name, path)
        {
        }

        public bool IsTeamsSite { get; set; }

        public bool IsPersonalSite { get; set; }

        public override TreeItemTypes BaseItemType => TreeItemTypes.SiteCollection;

        protected override TreeItemVM CreateFullItem() => SiteVM.CreateSiteVmFromWebUrl(Path);
    }
}
