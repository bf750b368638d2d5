using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>A favourite site (web) known only by name and URL.</summary>
    public class LiteFavouriteWebVM : SlimTreeItemVM
    {
        public LiteFavouriteWebVM()
        {
        }

        public LiteFavouriteWebVM(string name, string path) : base(name, path)
        {
        }

        public override TreeItemTypes BaseItemType => TreeItemTypes.Site;

        protected override TreeItemVM CreateFullItem() => WebVM.CreateFromPath(Path);
    }
}
