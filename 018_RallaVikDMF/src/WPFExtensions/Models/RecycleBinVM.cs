using System;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>The recycle bin of a site; selecting it lists the deleted items.</summary>
    public class RecycleBinVM : TreeItemVM
    {
        public RecycleBinVM()
        {
            Name = DMFUtilities.DMFLanguageCentre._RecycleBin();
        }

        public RecycleBinVM(TreeItemVM parent) : base(parent)
        {
            Name = DMFUtilities.DMFLanguageCentre._RecycleBin();
            Parent = parent;
            Path = parent?.Path;
            WebUrl = parent?.WebUrl;
            SiteId = parent switch
            {
                WebVM webVm => webVm.SiteId,
                SiteVM siteVm => siteVm.Site?.ID ?? Guid.Empty,
                _ => Guid.Empty
            };
        }

        public Guid SiteId { get; set; }

        public override bool SupportsNavigation => true;
        public override bool HasChildren => false;

        public override ItemFilter CreateFilter()
        {
            if (string.IsNullOrWhiteSpace(Path))
            {
                return new NullFilter();
            }

            return new RecycledItemFilter
            {
                Location = new Uri(Path),
                SiteId = SiteId,
                PageSize = DMFUtilities.DMFSettings.Current.FileListReturnRows.Value,
                CorrelationId = ItemFilter.NewCorrelationId()
            };
        }
    }
}
