using System;
using System.Collections.Generic;
using System.ComponentModel;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// Hub site under a server; its children are the hub's own sub-hubs followed by the site
    /// collections joined to it. A dummy hub groups the sites joined to no hub.
    /// </summary>
    public class HubSiteVM : SiteVM
    {
        public HubSiteVM()
        {
        }

        public HubSiteVM(HubSite hubSite, TreeItemVM parent) : base(hubSite == null ? null : new miveRenSite(hubSite.SiteUrl, hubSite.Title), parent)
        {
            HubSiteId = hubSite?.ID ?? Guid.Empty;
            IsDummyHubSite = hubSite == null;
            Children.Add(new DummyVM());
        }

        public Guid HubSiteId { get; set; }

        public bool IsDummyHubSite { get; set; }

        public override TreeItemTypes BaseItemType => TreeItemTypes.HubSite;
        public override bool HasChildren => true;

        protected override void Load(bool skipFilter)
        {
            AddChildren(GetChildren(WebAppUrl, HubSiteId, IsDummyHubSite, Filter, skipFilter));
        }

        protected override void LoadWithBackgroundWorker(bool skipFilter)
        {
            ExecuteBackgroundWorker(new BackgroundWorkerArgs<HubSiteVM> { Model = this, UrlFilter = WebAppUrl, Filter = Filter, SkipFilter = skipFilter });
        }

        protected override void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            if (e.Argument is BackgroundWorkerArgs<HubSiteVM> args)
            {
                e.Result = GetChildren(args.UrlFilter, args.Model.HubSiteId, args.Model.IsDummyHubSite, args.Filter, args.SkipFilter);
            }
        }

        protected override void LoadAsync_WorkCompletedOk(RunWorkerCompletedEventArgs e)
        {
            if (e.Result is List<object> children)
            {
                AddChildren(children);
            }
        }

        /// <summary>Sub-hubs (none for the dummy hub) and then the joined site collections.</summary>
        private static List<object> GetChildren(string serverUrl, Guid hubSiteId, bool isDummyHubSite, string filter, bool showAll)
        {
            var children = new List<object>();
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                if (!isDummyHubSite)
                {
                    children.AddRange(proxy.GetHubSites(serverUrl, hubSiteId, filter, showAll) ?? new List<HubSite>());
                }
                children.AddRange(proxy.GetSitesForHub(serverUrl, hubSiteId, showAll, filter) ?? new List<miveRenSite>());
            });
            return children;
        }

        private void AddChildren(IEnumerable<object> children)
        {
            WebAppVM.AddHubSitesAndSites(this, children);
            UpdateInfoPanel();
        }
    }
}
