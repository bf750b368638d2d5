using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>A favourite library known only by name and URL.</summary>
    public class LiteFavouriteListVM : SlimTreeItemVM
    {
        public LiteFavouriteListVM()
        {
        }

        public LiteFavouriteListVM(string name, string path) : base(name, path)
        {
        }

        public override TreeItemTypes BaseItemType => TreeItemTypes.Library;
        public override bool SupportsDrop => true;

        protected override TreeItemVM CreateFullItem() => ListVM.CreateLiteListFromPath(Path);
    }
}
