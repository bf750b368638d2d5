using System.Collections.Generic;
using System.ComponentModel;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// Lightweight tree node that knows only a name and a URL (pushed or synced favourites). The
    /// full node is looked up through the local service when the node is first selected or
    /// expanded; its filter and children are then used.
    /// </summary>
    public class SlimTreeItemVM : TreeItemVM
    {
        private TreeItemVM _fullItem;

        public SlimTreeItemVM()
        {
        }

        public SlimTreeItemVM(string name, string path)
        {
            Name = name;
            Path = path;
            Children.Add(new DummyVM());
        }

        public override bool SupportsNavigation => true;

        /// <summary>The full node for Path, or null when the service finds none.</summary>
        protected virtual TreeItemVM CreateFullItem() => null;

        private TreeItemVM FullItem => _fullItem ??= CreateFullItem();

        public override ItemFilter CreateFilter() => FullItem?.CreateFilter() ?? CreateInvalidItemFilter();

        protected override void Load(bool skipFilter)
        {
            AddChildren(GetFullItemChildren(FullItem));
        }

        protected override void LoadWithBackgroundWorker(bool skipFilter)
        {
            ExecuteBackgroundWorker(skipFilter);
        }

        protected override void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            e.Result = GetFullItemChildren(FullItem);
        }

        protected override void LoadAsync_WorkCompletedOk(RunWorkerCompletedEventArgs e)
        {
            AddChildren(e.Result as List<TreeItemVM> ?? new List<TreeItemVM>());
        }

        private static List<TreeItemVM> GetFullItemChildren(TreeItemVM fullItem)
        {
            if (fullItem == null)
            {
                return new List<TreeItemVM>();
            }

            fullItem.LoadChildren();
            return new List<TreeItemVM>(fullItem.Children);
        }

        private void AddChildren(IEnumerable<TreeItemVM> children)
        {
            foreach (var child in children)
            {
                child.Parent = this;
                Children.Add(child);
            }

            UpdateInfoPanel();
        }
    }
}
