/*
 * Tree view model for a site node. It wraps a web model, exposes its path, permissions and change
 * tokens, and loads child lists and subsites through the local service channel. Children load
 * either directly in Load or on a background worker, and both paths call the same GetWebChildren
 * query and hand the results to AddChildren. Each subsite child gets a dummy placeholder so it
 * shows as expandable until it is opened. Assigning Web copies the model's fields into the base
 * properties, so Update builds and assigns a whole new model to refresh them.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Events;
using RallaVik.DMF.WPFExtensions.Windows;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.Threading.Tasks;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace RallaVik.DMF.WPFExtensions.Models
{
    public class WebVM : TreeItemVM
    {
        /// <summary>
        /// Backing model, read and written through Web, whose setter copies its fields into the
        /// base properties.
        /// </summary>
        private miveRenWeb _web;

        /// <summary>
        /// The node counts as limited access whenever the ViewListItems flag is missing from the
        /// effective permissions, whatever other flags are set.
        /// </summary>
        public override bool LimitedAccess => !EffectiveBasePermissions.HasFlag(SPBasePermissions.ViewListItems);

        public override TreeItemTypes BaseItemType => TreeItemTypes.Site;

        /// <summary>
        /// The expander is hidden only when a model is present and its child count is exactly zero.
        /// </summary>
        public override bool HasChildren =>
            Web == null || Web.Children != 0; // If child count is unknown, we *might* have children

        protected override bool PreCheckFilterOnLoad => true;
        /// <summary>
        /// When no positive count is cached, this makes a blocking service call through
        /// EnsureChildCount, then returns the count, or 0 if it is still not positive.
        /// </summary>
        public override int ChildCount
        {
            get
            {
                EnsureChildCount();
                return ChildCountIsLoaded ? (int)Web.Children : 0;
            }
        }

        /// <summary>
        /// True when filtering is on only because of content classes, with both the text filter and
        /// the URL filter empty. Loading then uses the unfiltered query and turns the content
        /// classes into include flags.
        /// </summary>
        private bool ContentClassFilterOnly => IsFiltered && string.IsNullOrEmpty(Filter) && string.IsNullOrEmpty(UrlFilter);

        internal override FilterType FilterType => FilterType.SitesAndLibraries;

        /// <summary>
        /// With no model the path is empty, which also makes WebUrl empty and turns off web
        /// navigation.
        /// </summary>
        public override string Path => ((miveRenArtifact)Web)?.FullPathString ?? string.Empty;
        public override string WebUrl => Path;
        public override string Description => ((miveRenArtifact)Web)?.Description ?? string.Empty;

        /// <summary>
        /// Returns Guid.Empty both when no model is set and when the model's own ID is empty.
        /// </summary>
        public override Guid ID => (Web == null || Web.ID == Guid.Empty) ? Guid.Empty : Web.ID;

        public override string Name
        {
            // A name assigned directly wins; otherwise the model's display text is used, or empty
            // when there is no model.
            get => string.IsNullOrEmpty(base.Name) ? ((miveRenArtifact)Web)?.DisplayText ?? string.Empty : base.Name;
            set => base.Name = value;
        }

        public override bool SupportsWebNavigation =>
            !string.IsNullOrEmpty(Path) && !DMFUtilities.DMFSettings.Current.DisableOutlookNavigateToSite.Value;

        /// <summary>
        /// Derived from the model, so it is kept out of XML and data-contract serialization.
        /// </summary>
        [XmlIgnore]
        [IgnoreDataMember]
        public Guid SiteId => Web != null ? Web.SiteID : Guid.Empty;

        /// <summary>
        /// Set to true on web nodes that CreateRestrictedLocationVm builds from a URL because they
        /// were not found in the loaded tree.
        /// </summary>
        public bool IsRestrictedLocation { get; set; }

        [XmlIgnore]
        [IgnoreDataMember]
        public string ChangeToken
        {
            // CheckForChanges passes this token, together with SiteChangeToken, to the service. It
            // is empty when there is no model.
            get => Web?.ChangeToken ?? string.Empty;
        }

        [XmlIgnore]
        [IgnoreDataMember]
        public string SiteChangeToken
        {
            get => Web?.SiteChangeToken ?? string.Empty;
        }

        public miveRenWeb Web
        {
            get => _web;
            set
            {
                _web = value;
                // Only a non-null model overwrites path, description, ID, server URL and
                // permissions; assigning null leaves the previous values in place.
                if (_web != null)
                {
                    Path = _web.FullPathString;
                    WebUrl = Path;
                    Description = _web.Description;
                    ID = _web.ID;
                    // The web application URL is derived from the site path, and Update opens its
                    // service client against it.
                    WebAppUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(Path);
                    EffectiveBasePermissions = Web.EffectiveBasePermissions;
                }
                // Runs for null too, so WebUrl always matches whatever Path holds.
                WebUrl = Path;
                OnPropertyChanged(nameof(Web));
                // HasChildren is computed from Web, so its bindings are notified as well.
                OnPropertyChanged(nameof(HasChildren));
            }
        }

        /// <summary>
        /// A missing model or a count of zero or less counts as not loaded. A site with no children
        /// is therefore queried again every time ChildCount is read.
        /// </summary>
        private bool ChildCountIsLoaded => Web?.Children > 0;

        /// <summary>This constructor only exists for serialization, please use one of
        /// the other constructors as this is not supported.</summary>
        [Obsolete("This constructor only exists for serialization, please use one of the other constructors as this is not supported.", true)]
        public WebVM()
        {
        }

        /// <summary>
        /// Creates a root node with no parent.
        /// </summary>
        public WebVM(miveRenWeb web) : this(web, null)
        {
        }

        public WebVM(miveRenWeb web, TreeItemVM parent) : base(parent)
        {
            // Goes through the Web setter so the base properties are filled from the model.
            Web = web;
        }

        /// <summary>
        /// Loads on the calling thread; the filtered query is used only when filtering involves the
        /// text or URL filter, not content classes alone.
        /// </summary>
        protected override void Load(bool skipFilter)
        {
            if (Web == null)
            {
                DMFUtilities.Trace.WriteError("Web model is null. Cannot load WebVM children.");
                return;
            }
            var children = GetWebChildren(Web, Filter, UrlFilter, ContentClassFilter, IsFiltered
                 && !ContentClassFilterOnly
                , skipFilter);

            AddChildren(children);
        }

        /// <summary>
        /// Copies the current filter state into the worker arguments, and DoWork reads only these,
        /// not the view model's properties.
        /// </summary>
        protected override void LoadWithBackgroundWorker(bool skipFilter)
        {
            if (Web == null)
            {
                DMFUtilities.Trace.WriteError("Web model is null. Cannot load WebVM children.");
                return;
            }
            ExecuteBackgroundWorker(new BackgroundWorkerArgsWithContentClassFilter<miveRenWeb>
            {
                Server = ServerObject,
                Model = Web,
                Filter = Filter,
                UrlFilter = UrlFilter,
                ContentClassFilter = ContentClassFilter,
                IsFiltered = IsFiltered && !ContentClassFilterOnly,
                SkipFilter = skipFilter
            });
        }

        protected override void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            // Any other argument type yields an empty list, so no children and no recycle bin are
            // added.
            e.Result = e.Argument is BackgroundWorkerArgsWithContentClassFilter<miveRenWeb> args
                ? GetWebChildren(args.Model, args.Filter, args.UrlFilter, args.ContentClassFilter, args.IsFiltered
                    , args.SkipFilter)
                : new List<miveRenArtifact>();
        }

        protected override void BackgroundWorker_WorkCompletedError(RunWorkerCompletedEventArgs e, Exception ex,
            string errorMessage)
        {
            // A web time-out fault is logged only as a warning and the current children are
            // filtered again; any other error shows a retry panel.
            if (ex is FaultException<ServiceTypes.DataContracts.WebTimeOutFault>)
            {
                DMFUtilities.Trace.WriteWarning(ex.ToString());
                FilterChildren();
            }
            else
            {
                DMFUtilities.Trace.WriteError(ex.ToString());
                // The panel is raised on currentTreeItem, so nothing is shown when that is null,
                // and the Show event bubbles up from there.
                currentTreeItem?.RaiseEvent(new InformationPanelRoutedEventArgs(InformationPanelEvents.ShowEvent, this,
                    new InformationPanelModel(
                        DMFUtilities.DMFLanguageCentre._UnexpectedError()
                        , DMFUtilities.DMFLanguageCentre._GenericTimeOutNoLocation()
                        , DMFUtilities.DMFLanguageCentre._Retry()
                        , Commands.InfoBarCommands.Retry, this)));
            }
        }


        protected override void LoadAsync_WorkCompletedOk(RunWorkerCompletedEventArgs e)
        {
            var children = e?.Result as List<miveRenArtifact>;
            // A result that is not a list of artifacts is logged and nothing is added.
            if (children == null)
            {
                DMFUtilities.Trace.WriteError(
                    "Background worker did not return a List of miveRenArtifacts. Cannot load Children.");
                return;
            }
            // The recycle bin is added here only when the setting exists and is false; AddChildren
            // checks for an existing RecycleBinVM, so it never adds a second one.
            if (children.Count > 0 && DMFUtilities.DMFSettings.Current.DisableRecycleBin !=
                null
                && !DMFUtilities.DMFSettings.Current.DisableRecycleBin.Value)
            {
                Children.Add(new RecycleBinVM(this));
            }
            AddChildren(children);
        }

        public override object Clone()
        {
            // The clone is created with this node as its parent, and then this node's properties
            // are copied onto it.
            var clone = new WebVM(Web, this);
            this.ReflectionCopyProperties(clone);
            return clone;
        }

        public override void Update()
        {
            base.Update();
            try
            {
                // Blocking service call; only the first "web" element in the returned XML is used.
                var el = XDocument.Parse(new DMFServiceClient(WebAppUrl, ServerObject).GetWebDetails(Path).OuterXml)
                         .Descendants("web")
                         .FirstOrDefault();
                if (el == null)
                {
                    DMFUtilities.Trace.WriteWarning("Could not retrieve Web Element");
                    return;
                }

                // Each attribute that is missing falls back to the current model's value.
                var newName = el.Attribute("nicesitename")?.Value ?? Web.DisplayText;
                var newDescription = el.Attribute("Description")?.Value ?? Web.Description;
                var newChangeToken = el.Attribute("chtoken")?.Value ?? Web.ChangeToken;
                var newSiteChangeToken = el.Attribute("sitecollectionchtoken")?.Value ?? Web.SiteChangeToken;
                // Parsed with the invariant culture, so "12" gives 12, while a missing or
                // non-numeric value keeps the current count.
                var newChildren = long.TryParse(el.Attribute("children")?.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, out var i)
                    ? i : Web.Children;
                // The permission mask is read as an unsigned 64-bit number and cast to the flags
                // enum.
                var newEffectiveBasePermissions = ulong.TryParse(el.Attribute("effectivepermissions")?.Value
                    , NumberStyles.Integer, CultureInfo.InvariantCulture, out var result)
                    ? (SPBasePermissions)result : Web.EffectiveBasePermissions;
                // ID, SiteID, path and IsLite carry over unchanged, and assigning a new model
                // reruns the Web setter and its change notifications.
                Web = new miveRenWeb
                {
                    ID = Web.ID
                    ,
                    SiteID = Web.SiteID
                    ,
                    FullPathString = Path
                    ,
                    DisplayText = newName
                    ,
                    Description = newDescription
                    ,
                    Children = newChildren
                    ,
                    ChangeToken = newChangeToken
                    ,
                    SiteChangeToken = newSiteChangeToken
                    ,
                    EffectiveBasePermissions = newEffectiveBasePermissions
                    ,
                    IsLite = Web.IsLite
                };

                // A name that was set directly is kept; only an empty name takes the server's site
                // name.
                base.Name = string.IsNullOrEmpty(base.Name) ? newName : base.Name;
                Description = Web.Description;
            }
            catch (Exception ex)
            {
                // Any failure, including one from the service, is logged and leaves the previous
                // model in place.
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        internal override void CheckForChanges()
        {
            try
            {
                // With no server there is nothing to compare against, so the change state stays as
                // it was.
                if (Server == null)
                {
                    return;
                }
                if (!IsExpanded && HasDummyChild)
                {
                    // If WebVM has not been expanded yet there can be no
                    // new changes since last update
                    return;
                }

                bool hasChanges = false;

                // Asks the local service whether the site collection or this web has changed since
                // the stored change tokens; the result is captured from inside the channel
                // callback.
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                {
                    hasChanges = proxy.SiteCollectionHasChanges(Path, SiteId, ID, SiteChangeToken, ChangeToken);
                });

                // Reached only when the call did not throw; on an error it is logged and no result
                // is set.
                SetCheckForChangesResults(hasChanges);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                return;
            }
        }

        /// <summary>
        /// Finds or builds the nodes from this site down to the restricted web, list or item
        /// described by locationInfo. It returns the node to display and the chain of nodes below
        /// this one, top first.
        /// </summary>
        internal override (TreeItemVM restrictedLocationParentDisplayItem, IList<TreeItemVM> restrictedLocationPath) CreateRestrictedLocationVm(
            RestrictedLocationInfo locationInfo)
        {
            var webVm = this;
            // A deeper web is looked up only when its URL starts with this site's path and differs
            // from it. For example, this node at /sites/a with a target of /sites/a/b qualifies,
            // while a target equal to /sites/a keeps webVm as this node.
            if (!Path.Equals(locationInfo.WebUrl, StringComparison.OrdinalIgnoreCase) &&
                locationInfo.WebUrl.StartsWith(Path, StringComparison.OrdinalIgnoreCase))
            {
                if (!this.TryFindItemByPath(locationInfo.WebUrl, out webVm))
                {
                    webVm = CreateFromPath(locationInfo.WebUrl);
                    webVm.IsRestrictedLocation = true;
                    // The dummy placeholder is removed first so the real child does not sit beside
                    // it.
                    if (HasDummyChild)
                    {
                        Children.Clear();
                    }
                    InsertChildByAlphabeticalOrder(webVm);
                    UrlFilter = webVm.Path;
                }
            }
            // When the target web is this site itself, the returned chain starts empty.
            var orderedList = webVm != this
                ? new List<TreeItemVM> { webVm }
                : new List<TreeItemVM>();

            // This node is expanded only when a deeper web is involved.
            IsExpanded = webVm != this;
            if (locationInfo.IsWeb)
            {
                return (webVm, orderedList);
            }
            ListVM listVm;
            // A list that is not already in the tree is created as a lite list and inserted in
            // alphabetical order.
            if (!webVm.TryFindItemByPath(locationInfo.ListUrl, out listVm))
            {
                listVm = ListVM.CreateLiteListFromPath(locationInfo.ListUrl);
                if (webVm.HasDummyChild)
                {
                    webVm.Children.Clear();
                }
                webVm.InsertChildByAlphabeticalOrder(listVm);
            }

            orderedList.Add(listVm);

            webVm.IsExpanded = true;
            webVm.UrlFilter = listVm.Path;

            if (locationInfo.IsList)
            {
                return (listVm, orderedList);
            }

            (TreeItemVM itemVM, IList<TreeItemVM> children) = listVm.CreateRestrictedLocationVm(locationInfo);
            // The item level is handled by the list node; a null item means the location could not
            // be resolved, and an empty chain is returned.
            if (itemVM == null)
            {
                return (null, new List<TreeItemVM>());
            }
            // The list's result may already start with the list, so the list is added only when
            // missing, and the web is then put ahead of it; for example [item] becomes [web, list,
            // item].
            if (children.FirstOrDefault() != listVm)
            {
                children.Insert(0, listVm);
            }

            if (webVm != this)
            {
                children.Insert(0, webVm);
            }

            return (itemVM, children);


        }

        /// <summary>
        /// Runs the service call on a thread-pool thread; an empty or whitespace response gives
        /// false, and exceptions reach the caller.
        /// </summary>
        internal override async Task<bool> Validate()
        {
            var selectedUrl = Path;
            XDocument webDetails = null;
            await Task.Run(() =>
            {
                var xml = new DMFServiceClient(selectedUrl, ServerObject).GetWebDetails(selectedUrl)?.OuterXml;
                webDetails = string.IsNullOrWhiteSpace(xml) ? null : XDocument.Parse(xml);
            });
            var els = webDetails?.Descendants();
            if (els == null)
            {
                return false;
            }
            // Only the first siteaddress attribute found anywhere in the document is compared.
            var siteAddressAttributes = els.Attributes("siteaddress")
                .Select(p => p);
            var siteAddressAtt = siteAddressAttributes.FirstOrDefault();
            // The comparison ignores case and trailing slashes, so "/sites/a/" matches "/sites/A".
            var isValid = siteAddressAtt != null
                          && siteAddressAtt.Value.TrimEnd('/').Equals(selectedUrl.TrimEnd('/'), StringComparison.OrdinalIgnoreCase);
            if (!isValid)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Does nothing once real children are present; otherwise it removes the placeholder and
        /// refreshes the child count on a thread-pool thread.
        /// </summary>
        protected override async Task ExpandingInternalAsync()
        {
            if (!HasDummyChild)
            {
                return;
            }
            Children.Clear();
            await Task.Run(UpdateChildCount);
        }

        private void EnsureChildCount()
        {
            if (ChildCountIsLoaded)
            {
                return;
            }
            UpdateChildCount();
        }

        /// <summary>
        /// Writes the count into the model, which both ChildCount and HasChildren read; with no
        /// model nothing changes.
        /// </summary>
        private void UpdateChildCount()
        {
            if (Web == null)
            {
                return;
            }
            Web.Children = GetChildCount(Path);
        }

        private static int GetChildCount(string webUrl)
        {
            // The count starts at 0 and is set only inside the channel callback.
            var count = 0;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                count = proxy.GetWebChildCount(webUrl);
            });
            return count;
        }


        /// <summary>
        /// Adds view models for list and subsite artifacts in the order given and skips other
        /// artifact types. A recycle bin is added when there is at least one child, none exists yet
        /// and the setting does not disable it.
        /// </summary>
        private void AddChildren(ICollection<miveRenArtifact> children)
        {
            if (children.Count > 0 && !Children.OfType<RecycleBinVM>().Any())
            {
                // A missing setting converts to false, so the recycle bin is shown unless the
                // setting is explicitly true.
                if (!Convert.ToBoolean(DMFUtilities.DMFSettings.Current.DisableRecycleBin?.Value))
                {
                    Children.Add(new RecycleBinVM(this));
                }
            }

            foreach (var artifact in children)
            {
                switch (artifact)
                {
                    case miveRenList list:
                        var listVM = new ListVM(list, this);
                        Children.Add(listVM);
                        break;
                    case miveRenWeb web:
                        var webVM = new WebVM(web, this);
                        // Subsites get a DummyVM so they appear expandable before their own
                        // children are loaded.
                        webVM.Children.Add(new DummyVM());
                        Children.Add(webVM);
                        break;
                }
            }
            UpdateInfoPanel();
        }

        private static List<miveRenArtifact> GetWebChildren(miveRenWeb web, string filter, string urlFilter,
            List<string> contentClassFilter, bool isFiltered, bool skipFilter)
        {
            List<miveRenArtifact> children = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                // contentClassFilter must not be null. An empty list turns on both flags, and
                // Contains matches the literal strings, asterisk included; for example ["STS_Web"]
                // alone gives folders but not libraries.
                bool includeFolders = !contentClassFilter.Any() || contentClassFilter.Contains("STS_Web");
                bool includeLibraries = !contentClassFilter.Any() || contentClassFilter.Contains("STS_List_*");

                // The filtered query uses the text, URL and content-class filters; the unfiltered
                // one uses skipFilter and the two include flags.
                children = isFiltered
                    ? proxy.GetWebChildrenFiltered(web, filter, urlFilter, contentClassFilter)
                    : proxy.GetWebChildren(web, skipFilter, includeFolders, includeLibraries);
            });
            return children;
        }

        /// <summary>
        /// Fetches a lite web model for the URL and wraps it as a root node with a placeholder
        /// child. If no model comes back, the node has an empty path and Load logs an error.
        /// </summary>
        internal static WebVM CreateFromPath(string url)
        {
            miveRenWeb web = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                web = proxy.GetLiteWeb(url);
            });
            return new WebVM(web)
            {
                Children = { new DummyVM() }
            };
        }
    }
}
