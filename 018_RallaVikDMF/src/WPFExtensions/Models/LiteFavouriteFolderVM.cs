using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>A favourite folder or document set known only by name and URL.</summary>
    public class LiteFavouriteFolderVM : SlimTreeItemVM
    {
        public LiteFavouriteFolderVM()
        {
        }

        public LiteFavouriteFolderVM(string name, string path) : base(name, path)
        {
        }

        public bool IsDocumentSet { get; set; }

        public override TreeItemTypes BaseItemType => IsDocumentSet ? TreeItemTypes.DocumentSet : TreeItemTypes.Folder;
        public override bool SupportsDrop => true;

        protected override TreeItemVM CreateFullItem()
        {
            string webUrl = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { webUrl = proxy.GetWebUrlFromUrl(Path); });
            return string.IsNullOrEmpty(webUrl) ? null : new FolderVM(webUrl, DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(Path));
        }
    }
}
