using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// Tree node for one configured server. Its children are the site collections, or, with site
    /// grouping on, the hub sites followed by the sites joined to no hub.
    /// </summary>
    public class WebAppVM : TreeItemVM
    {
        private miveRenWebApp _webApp;

        public WebAppVM()
        {
        }

        public WebAppVM(miveRenWebApp webApp)
        {
            WebApp = webApp;
        }

        public miveRenWebApp WebApp
        {
            get => _webApp;
            set
            {
                _webApp = value;
                if (_webApp != null)
                {
                    Path = _webApp.FullPathString;
                    WebAppUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(Path);
                }

                OnPropertyChanged(nameof(WebApp));
            }
        }

        public override string Name
        {
            get => string.IsNullOrEmpty(base.Name) ? WebApp?.DisplayText ?? string.Empty : base.Name;
            set => base.Name = value;
        }

        public override string WebUrl => string.Empty;
        public override TreeItemTypes BaseItemType => TreeItemTypes.WebApplication;
        public override bool HasChildren => true;
        public override int ChildCount => (int)(WebApp?.Children ?? 0);
        protected override bool PreCheckFilterOnLoad => true;

        private bool UseSiteGrouping => ServerObject != null && ServerObject.SiteGroupingOptions.HasFlag(SiteGrouping.EnableGrouping);

        /// <summary>Reads the site count from the local service once; a known count is kept.</summary>
        public void EnsureChildCount()
        {
            if (WebApp == null || WebApp.Children > 0)
            {
                return;
            }

            UpdateChildCount();
        }

        public override void Update()
        {
            base.Update();
            try
            {
                UpdateChildCount();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        private void UpdateChildCount()
        {
            var count = 0;
            var path = Path;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { count = proxy.GetSiteCountUsingSearch(path, string.Empty); });
            WebApp.Children = count;
            OnPropertyChanged(nameof(ChildCount));
        }

        /// <summary>True when a site collection below this server is loaded whose path starts the given path.</summary>
        public bool ChildSiteExists(string path)
        {
            return !string.IsNullOrWhiteSpace(path) && Children.OfType<SiteVM>()
                .Any(s => !string.IsNullOrWhiteSpace(s.Path) && path.TrimEnd('/').StartsWith(s.Path.TrimEnd('/'), StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Asks the local service's search whether the path exists on the server.</summary>
        public static bool PathExists(string webAppUrl, string path)
        {
            var exists = false;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { exists = proxy.CheckPathExistsUsingSearch(webAppUrl, path); });
            return exists;
        }

        protected override void Load(bool skipFilter)
        {
            AddChildren(GetChildren(Path, ServerObject?.search == true, UseSiteGrouping, Filter, UrlFilter, IsFiltered, skipFilter));
        }

        protected override void LoadWithBackgroundWorker(bool skipFilter)
        {
            ExecuteBackgroundWorker(new BackgroundWorkerArgs<WebAppVM>
            {
                Model = this, Server = ServerObject, Filter = Filter, UrlFilter = UrlFilter, IsFiltered = IsFiltered, SkipFilter = skipFilter
            });
        }

        protected override void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            if (e.Argument is BackgroundWorkerArgs<WebAppVM> args)
            {
                e.Result = GetChildren(args.Model.Path, args.Server?.search == true, args.Model.UseSiteGrouping, args.Filter, args.UrlFilter, args.IsFiltered, args.SkipFilter);
            }
        }

        protected override void LoadAsync_WorkCompletedOk(RunWorkerCompletedEventArgs e)
        {
            if (e.Result is List<object> children)
            {
                AddChildren(children);
            }
        }

        protected override void BackgroundWorker_WorkCompletedError(RunWorkerCompletedEventArgs e, Exception ex, string errorMessage)
        {
            DMFUtilities.Trace.WriteError(ex.ToString());
            FilterChildren();
        }

        private static List<object> GetChildren(string serverUrl, bool useSearch, bool useGrouping, string filter, string urlFilter, bool isFiltered, bool showAll)
        {
            var children = new List<object>();
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                if (useGrouping)
                {
                    children.AddRange(proxy.GetHubSites(serverUrl, Guid.Empty, filter, showAll) ?? new List<HubSite>());
                    children.AddRange(proxy.GetSitesForHub(serverUrl, Guid.Empty, showAll, filter) ?? new List<miveRenSite>());
                }
                else if (useSearch)
                {
                    children.AddRange(proxy.GetSitesUsingSearch(serverUrl, showAll, filter, out _) ?? new List<miveRenSite>());
                }
                else
                {
                    children.AddRange((isFiltered ? proxy.GetSitesFiltered(serverUrl, filter, urlFilter) : proxy.GetSites(serverUrl)) ?? new List<miveRenSite>());
                }
            });
            return children;
        }

        private void AddChildren(IEnumerable<object> children)
        {
            AddHubSitesAndSites(this, children);
            UpdateInfoPanel();
        }

        /// <summary>Hub sites and site collections as child nodes of a web application or a hub site.</summary>
        internal static void AddHubSitesAndSites(TreeItemVM parent, IEnumerable<object> children)
        {
            foreach (var child in children)
            {
                switch (child)
                {
                    case HubSite hub:
                        parent.Children.Add(new HubSiteVM(hub, parent));
                        break;
                    case miveRenSite site:
                        parent.Children.Add(new SiteVM(site, parent) { Children = { new DummyVM() } });
                        break;
                }
            }
        }
    }
}
