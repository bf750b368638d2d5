using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// Tree node for a site collection; its children are the root web's libraries and sub-sites,
    /// with the recycle bin first.
    /// </summary>
    public class SiteVM : TreeItemVM
    {
        private miveRenSite _site;

        public SiteVM()
        {
        }

        public SiteVM(miveRenSite site) : this(site, null)
        {
        }

        public SiteVM(miveRenSite site, TreeItemVM parent) : base(parent)
        {
            Site = site;
            Parent = parent;
        }

        public miveRenSite Site
        {
            get => _site;
            set
            {
                _site = value;
                if (_site != null)
                {
                    Path = _site.FullPathString;
                    WebUrl = Path;
                    ID = _site.ID;
                    Description = _site.Description;
                    EffectiveBasePermissions = _site.EffectiveBasePermissions;
                }

                OnPropertyChanged(nameof(Site));
                OnPropertyChanged(nameof(HasChildren));
            }
        }

        public override string Name
        {
            get => string.IsNullOrEmpty(base.Name) ? Site?.DisplayText ?? string.Empty : base.Name;
            set => base.Name = value;
        }

        public override TreeItemTypes BaseItemType => TreeItemTypes.SiteCollection;
        public override bool SupportsWebNavigation => !string.IsNullOrEmpty(Path) && !DMFUtilities.DMFSettings.Current.DisableOutlookNavigateToSite.Value;
        public override bool HasChildren => Site == null || Site.Children != 0;
        public override int ChildCount => (int)(Site?.Children ?? 0);
        public override bool LimitedAccess => !EffectiveBasePermissions.HasFlag(SPBasePermissions.ViewListItems);
        protected override bool PreCheckFilterOnLoad => true;
        internal override FilterType FilterType => FilterType.SitesAndLibraries;

        private bool ContentClassFilterOnly => IsFiltered && string.IsNullOrEmpty(Filter) && string.IsNullOrEmpty(UrlFilter);

        protected override void Load(bool skipFilter)
        {
            AddChildren(GetSiteChildren(Site, Filter, UrlFilter, ContentClassFilter, IsFiltered && !ContentClassFilterOnly, skipFilter));
        }

        protected override void LoadWithBackgroundWorker(bool skipFilter)
        {
            ExecuteBackgroundWorker(new BackgroundWorkerArgsWithContentClassFilter<miveRenSite>
            {
                Server = ServerObject, Model = Site, Filter = Filter, UrlFilter = UrlFilter, ContentClassFilter = ContentClassFilter,
                IsFiltered = IsFiltered && !ContentClassFilterOnly, SkipFilter = skipFilter
            });
        }

        protected override void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            e.Result = e.Argument is BackgroundWorkerArgsWithContentClassFilter<miveRenSite> args
                ? GetSiteChildren(args.Model, args.Filter, args.UrlFilter, args.ContentClassFilter, args.IsFiltered, args.SkipFilter)
                : new List<miveRenArtifact>();
        }

        protected override void LoadAsync_WorkCompletedOk(RunWorkerCompletedEventArgs e)
        {
            if (e.Result is List<miveRenArtifact> children)
            {
                AddChildren(children);
            }
        }

        protected override void BackgroundWorker_WorkCompletedError(RunWorkerCompletedEventArgs e, Exception ex, string errorMessage)
        {
            DMFUtilities.Trace.WriteError(ex.ToString());
            FilterChildren();
        }

        /// <summary>An empty content-class filter includes both sub-sites ("STS_Web") and libraries ("STS_List_*").</summary>
        private static List<miveRenArtifact> GetSiteChildren(miveRenSite site, string filter, string urlFilter,
            List<string> contentClassFilter, bool isFiltered, bool skipFilter)
        {
            List<miveRenArtifact> children = null;
            if (site == null)
            {
                return new List<miveRenArtifact>();
            }

            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                children = isFiltered
                    ? proxy.GetSiteChildrenFiltered(site, filter, urlFilter, contentClassFilter)
                    : proxy.GetSiteChildren(site, skipFilter, !contentClassFilter.Any() || contentClassFilter.Contains("STS_Web"),
                        !contentClassFilter.Any() || contentClassFilter.Contains("STS_List_*"));
            });
            return children ?? new List<miveRenArtifact>();
        }

        private void AddChildren(ICollection<miveRenArtifact> children)
        {
            if (children.Count > 0 && !Convert.ToBoolean(DMFUtilities.DMFSettings.Current.DisableRecycleBin?.Value))
            {
                Children.Add(new RecycleBinVM(this));
            }

            foreach (var artifact in children)
            {
                switch (artifact)
                {
                    case miveRenList list:
                        Children.Add(new ListVM(list, this));
                        break;
                    case miveRenWeb web:
                        Children.Add(new WebVM(web, this) { Children = { new DummyVM() } });
                        break;
                }
            }

            UpdateInfoPanel();
        }

        public override object Clone()
        {
            var clone = new SiteVM(Site, this);
            this.ReflectionCopyProperties(clone);
            return clone;
        }

        /// <summary>The site collection at the URL from the local service, or null when there is none.</summary>
        public static SiteVM CreateSiteVmFromWebUrl(string url)
        {
            miveRenSite site = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { site = proxy.GetSite(url); });
            return site == null ? null : new SiteVM(site);
        }
    }
}
