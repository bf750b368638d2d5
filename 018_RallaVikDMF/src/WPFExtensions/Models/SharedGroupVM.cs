using System.Collections.Generic;
using System.ComponentModel;
using RallaVik.DMF.ServiceProxy;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// The "Shared with me" group under the favourites; its children come from the local service
    /// as the shared locations and one SharedFilesVM.
    /// </summary>
    public class SharedGroupVM : TreeItemVM
    {
        public override string WebUrl => string.Empty;
        public override string WebAppUrl => string.Empty;

        protected override void Load(bool skipFilter) => AddChildren(GetSharedItems());

        protected override void LoadWithBackgroundWorker(bool skipFilter) => ExecuteBackgroundWorker(skipFilter);

        protected override void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e) => e.Result = GetSharedItems();

        protected override void LoadAsync_WorkCompletedOk(RunWorkerCompletedEventArgs e) => AddChildren(e.Result as List<TreeItemVM>);

        private static List<TreeItemVM> GetSharedItems()
        {
            List<TreeItemVM> items = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { items = proxy.GetItemsSharedWithMeFromAll365Servers(false); });
            return items;
        }

        private void AddChildren(List<TreeItemVM> items)
        {
            foreach (var item in items ?? new List<TreeItemVM>())
            {
                item.Parent = this;
                Children.Add(item);
            }
        }
    }
}
