/*
 * A view model for one node of a WPF tree. It holds the node's name, path, URLs, text, URL and
 * content-class filters, and its selection, highlight and permission state, and raises a property
 * change for most setters. Children load synchronously through the Load hook, or on a
 * BackgroundWorker through the LoadWithBackgroundWorker and DoWork hooks that subclasses override.
 * A shared counter tracks outstanding loads; when it returns to zero it releases anyone awaiting
 * WaitForLoadToComplete. Navigating to a URL walks down the children whose paths prefix it,
 * reloading unloaded nodes with a URL filter, and falls back to a restricted-location lookup over
 * the local service. A DummyVM child marks children that are not loaded yet.
 */
using DMFUtilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceProxy.Cache;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.DataContracts;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// IsReference makes DataContractSerializer keep object identity, so the parent/child cycle
    /// formed by the _parent and Children data members serializes without endless recursion.
    /// </summary>
    [DataContract(IsReference = true)]
    public class TreeItemVM : TreeItemBase, IRetriable, ICloneable, ITreeItemModel, IDMFTreeViewItem, IDisposable
    {
        /// <summary>
        /// Created on the first ExecuteBackgroundWorker call and reused for later loads; its
        /// handlers are attached for each run and detached when the run completes and in Dispose.
        /// </summary>
        private BackgroundWorker _backgroundWorker;

        /// <summary>
        /// Filled on first access of LazyEffectiveBasePermissions, with GetEffectiveBasePermissions
        /// as its factory.
        /// </summary>
        private LazyProperty<SPBasePermissions> _lazyEffectiveBasePermissions;
        /// <summary>
        /// Backing fields for the three filters; each getter turns null into an empty value, so
        /// IsFiltered never meets null.
        /// </summary>
        private string _filter;
        private string _urlFilter;
        private List<string> _contentClassFilter;

        private Guid _id;
        private string _name;
        private string _description;
        /// <summary>
        /// Starts true; Expanded and the error path of CreateFilter read it.
        /// </summary>
        private bool _canNavigate = true;
        private bool _isPushFavourite;
        /// <summary>
        /// Serialized so a copied subtree keeps its parent link; PrepForDiskSave clears it across
        /// the subtree before a disk save.
        /// </summary>
        [DataMember] private TreeItemVM _parent;
        private string _webUrl;

        private ObservableCollection<TreeItemVM> _children;
        /// <summary>
        /// Only one waiter is held at a time; the LoadChildrenDispatchCount setter completes it
        /// with true when the count returns to zero, and WaitForLoadToComplete replaces it.
        /// </summary>
        private TaskCompletionSource<bool> _waitForLoadTaskCompletionSource;
        /// <summary>
        /// Number of loads in progress, raised by ShowLoading and lowered by HideLoading; read only
        /// through the clamped LoadChildrenDispatchCount property.
        /// </summary>
        private int _loadChildrenDispatchCount;

        private bool _isExpanded;
        private bool _selected;
        private bool _isHighlighted;
        private bool _hasNewContent;
        /// <summary>
        /// Set once by Dispose(bool) so a second dispose does nothing.
        /// </summary>
        private bool _isDisposed;

        /// <summary>
        /// Value of the current domain of this item.
        /// </summary>
        private string _webAppUrl;
        private string _path;
        private bool _isRightClickItem;
        private bool _showRightClickHighlighting;
        /// <summary>
        /// Read once per process when the type is initialised.
        /// </summary>
        private static readonly string s_currentProcessName = System.Diagnostics.Process.GetCurrentProcess().ProcessName;
        /// <summary>
        /// True when the process name is blank or contains "Service"; FindParentTreeItemVmFromTree
        /// then returns null instead of calling the dispatcher.
        /// </summary>
        private static readonly bool s_isLocalService = string.IsNullOrWhiteSpace(s_currentProcessName) || s_currentProcessName.Contains("Service");

        /// <summary>
        /// Capability flags that are off in the base class; subclasses override them. CreateFilter
        /// reads SupportsNavigation.
        /// </summary>
        public virtual bool SupportsNavigation => false;
        public virtual bool SupportsWebNavigation => false;
        public virtual bool SupportsDrop => false;

        /// <summary>
        /// True whenever WebAppUrl resolves to a non-blank value, which includes a value inherited
        /// from the parent.
        /// </summary>
        [IgnoreDataMember]
        internal virtual bool RequiresLicense => !string.IsNullOrWhiteSpace(WebAppUrl);

        /// <summary>
        /// The WPF container shown for this item. It serves as dialog owner, source of routed
        /// info-panel events and start of the visual-tree parent search; it is not serialized and
        /// PrepForDiskSave clears it.
        /// </summary>
        [IgnoreDataMember]
        public TreeViewItem currentTreeItem { get; set; }

        /// <summary>
        /// Only subclasses can set it.
        /// </summary>
        [IgnoreDataMember]
        public virtual bool LimitedAccess { get; protected set; }

        [IgnoreDataMember]
        private LazyProperty<SPBasePermissions> LazyEffectiveBasePermissions
        {
            // Built on first access, so reading PermissionsHasLoaded creates the wrapper but does
            // not compute the value.
            get { return _lazyEffectiveBasePermissions ?? (_lazyEffectiveBasePermissions = new LazyProperty<SPBasePermissions>(GetEffectiveBasePermissions)); }
        }

        [IgnoreDataMember]
        public bool PermissionsHasLoaded => LazyEffectiveBasePermissions != null && LazyEffectiveBasePermissions.IsValueCreated;

        public SPBasePermissions EffectiveBasePermissions
        {
            get
            {
                // Until the base class marks the item as deserialized, reads return no permissions
                // and never start the service call.
                if (!IsDeserialized)
                {
                    return default;
                }

                // The state is captured before Value is read so that only the read that actually
                // fetches the permissions raises PermissionsHasLoaded; later reads raise nothing.
                bool previousPermissionLoaded = PermissionsHasLoaded;
                SPBasePermissions result = LazyEffectiveBasePermissions.Value;

                if (!previousPermissionLoaded && PermissionsHasLoaded)
                {
                    OnPropertyChanged("PermissionsHasLoaded");
                }

                return result;
            }

            set
            {
                // An assigned zero goes through SetDefaultValue instead of being stored as the
                // value itself.
                if (value == default)
                {
                    LazyEffectiveBasePermissions.SetDefaultValue();
                }
                else
                {
                    LazyEffectiveBasePermissions.Value = value;
                }

                // Both notifications are raised on every set, even when the value does not change.
                OnPropertyChanged("EffectiveBasePermissions");
                OnPropertyChanged("PermissionsHasLoaded");
            }
        }

        /// <summary>
        /// The explicit interface member casts the same numeric flags to the interface's enum.
        /// </summary>
        BasePermissions IDMFTreeViewItem.EffectiveBasePermissions => (BasePermissions)EffectiveBasePermissions;

        [DataMember]
        public virtual DateTime LastAccessed { get; set; }

        [DataMember]
        public virtual string Filter
        {
            // The empty string is stored here, so later reads return the same instance.
            get { return _filter ?? (_filter = string.Empty); }
            set
            {
                // Null is stored as empty, and IsFiltered is re-announced on every set, whether or
                // not the text changed.
                _filter = value ?? string.Empty;
                OnPropertyChanged("Filter");
                OnPropertyChanged("IsFiltered");
            }
        }

        [DataMember]
        public virtual string UrlFilter
        {
            get { return _urlFilter ?? (_urlFilter = string.Empty); }
            set
            {
                _urlFilter = value ?? string.Empty;
                OnPropertyChanged("UrlFilter");
                OnPropertyChanged("IsFiltered");
            }
        }

        [DataMember]
        public List<string> ContentClassFilter
        {
            // The list is created once and kept, so callers that keep a reference see later
            // changes made by the setter.
            get { return _contentClassFilter ?? (_contentClassFilter = new List<string>()); }
            set
            {
                // The setter keeps its own list instance and copies into it; it never adopts the
                // caller's list.
                _contentClassFilter ??= new List<string>();

                // Null or an empty list clears the filter.
                if (value == null || !value.Any())
                {
                    _contentClassFilter.Clear();
                }
                else if (!_contentClassFilter.Equals(value))
                {
                    _contentClassFilter.Clear();
                    _contentClassFilter.AddRange(value);
                }

                OnPropertyChanged("ContentClassFilter");
                OnPropertyChanged("IsFiltered");
            }
        }

        [DataMember]
        public virtual Guid ID
        {
            get { return _id; }
            set
            {
                // Notifies on every set, even with an unchanged ID.
                _id = value;
                OnPropertyChanged("ID");
            }
        }

        [DataMember]
        public virtual string Name
        {
            // Null is stored as empty on first read, so Name never returns null.
            get { return _name ?? (_name = string.Empty); }
            set
            {
                _name = value ?? string.Empty;
                OnPropertyChanged("Name");
            }
        }

        [DataMember]
        public virtual string Description
        {
            get { return _description; }
            set
            {
                // Unlike Name, the description is stored and returned as given, including null.
                _description = value;
                OnPropertyChanged("Description");
            }
        }

        [DataMember]
        public bool CanNavigate
        {
            get
            {
                return _canNavigate;
            }
            set
            {
                // Notifies on every set.
                _canNavigate = value;
                OnPropertyChanged("CanNavigate");
            }
        }

        [DataMember]
        public bool IsPushFavourite
        {
            get
            {
                return _isPushFavourite;
            }
            set
            {
                // Notifies on every set.
                _isPushFavourite = value;
                OnPropertyChanged("IsPushFavourite");
            }
        }

        [DataMember]
        public virtual string WebUrl
        {
            // Returns null until a value is set; the setter stores empty for null.
            get { return _webUrl; }
            set
            {
                // Null is stored as an empty string.
                _webUrl = value ?? string.Empty;

                // Only the first non-blank URL sets the web-application URL; changing WebUrl later
                // leaves an existing _webAppUrl as it is.
                if (!string.IsNullOrWhiteSpace(_webUrl) && string.IsNullOrWhiteSpace(_webAppUrl))
                {
                    _webAppUrl = UrlUtility.GetServerUrlFromUrl(_webUrl);
                }
                OnPropertyChanged("WebUrl");
            }
        }

        [IgnoreDataMember]
        public virtual bool HasChildren
        {
            get
            {
                return true;
            }
        }

        [DataMember]
        public ObservableCollection<TreeItemVM> Children
        {
            get
            {
                // Created on first read, so Children is never null.
                return _children ?? (_children = new ObservableCollection<TreeItemVM>());
            }
            set
            {
                // Replacing the collection raises no change notification.
                _children = value ?? new ObservableCollection<TreeItemVM>();
            }
        }

        IEnumerable<IDMFTreeViewItem> IDMFTreeViewItem.Children => Children;

        [IgnoreDataMember]
        public bool HasDummyChild => Children?.Any(c => c is DummyVM) ?? true;

        [IgnoreDataMember]
        public bool ShowDescriptionAsTooltip => DMFSettings.Current.EnableToolTipDisplayForFolderDescription.Value;

        [IgnoreDataMember]
        public bool IsExpanding => LoadChildrenDispatchCount > 0;

        private int LoadChildrenDispatchCount
        {
            // Negative field values read as zero.
            get => _loadChildrenDispatchCount >= 0 ? _loadChildrenDispatchCount : 0;
            set
            {
                // Negative assignments are stored as zero, so an extra HideLoading cannot push the
                // count below zero. For example, two loads raise it to 2; the first HideLoading
                // leaves 1 and the waiter stays pending, and the second reaches 0 and releases it.
                _loadChildrenDispatchCount = value < 0 ? 0 : value;

                // Runs on every assignment that leaves the count at zero; the waiter is dropped
                // afterwards so it is never completed twice.
                if (!IsExpanding)
                {
                    _waitForLoadTaskCompletionSource?.SetResult(true);
                    _waitForLoadTaskCompletionSource = null;
                }

                OnPropertyChanged("IsExpanding");
            }
        }

        [DataMember]
        public virtual bool IsExpanded
        {
            get { return _isExpanded; }
            set
            {
                // Notifies on every set, even when the value is unchanged.
                _isExpanded = value;
                OnPropertyChanged("IsExpanded");
            }
        }

        [IgnoreDataMember]
        public virtual bool IsLite => ServerObject?.IsLite != null && ServerObject.IsLite.Value;

        [DataMember]
        public virtual bool IsSelected
        {
            get { return _selected; }
            set
            {
                // Repeated assignments of the same value do nothing.
                if (value == _selected)
                {
                    return;
                }

                _selected = value;

                // Before deserialization has finished, the value is stored but no change is
                // announced.
                if (!IsDeserialized)
                {
                    return;
                }

                OnPropertyChanged("IsSelected");
            }
        }

        [IgnoreDataMember]
        public virtual bool IsHighlighted
        {
            get { return _isHighlighted; }
            set
            {
                // Only real changes notify.
                if (value == _isHighlighted)
                {
                    return;
                }

                _isHighlighted = value;
                OnPropertyChanged("IsHighlighted");
            }
        }

        [IgnoreDataMember]
        public virtual bool IsFiltered => (!string.IsNullOrEmpty(Filter) || !string.IsNullOrEmpty(UrlFilter) || ContentClassFilter.Any());

        [DataMember]
        public virtual bool HasNewContent
        {
            get { return _hasNewContent; }
            set
            {
                // Only real changes notify.
                if (value == _hasNewContent)
                {
                    return;
                }

                _hasNewContent = value;
                OnPropertyChanged("HasNewContent");
            }
        }

        [IgnoreDataMember]
        protected virtual bool PreCheckFilterOnLoad => false;

        [IgnoreDataMember]
        internal virtual FilterType FilterType => FilterType.Folder;

        [DataMember]
        public virtual string WebAppUrl
        {
            get
            {
                // Resolution order: the cached value, own Path, own WebUrl, then the parent's
                // WebAppUrl, WebUrl and Path. Each hit is cached; an empty result is not, so later
                // reads try again.
                try
                {
                    if (!string.IsNullOrWhiteSpace(_webAppUrl))
                    {
                        return _webAppUrl;
                    }

                    if (!string.IsNullOrWhiteSpace(Path))
                    {
                        _webAppUrl = UrlUtility.GetServerUrlFromUrl(Path);
                        return _webAppUrl;
                    }

                    if (!string.IsNullOrWhiteSpace(WebUrl))
                    {
                        _webAppUrl = UrlUtility.GetServerUrlFromUrl(WebUrl);
                        return _webAppUrl;
                    }

                    // Reading Parent can start the visual-tree search through the dispatcher.
                    if (Parent != null)
                    {
                        // This reads the parent's WebAppUrl getter, so the search runs up the
                        // ancestors until one resolves.
                        if (!string.IsNullOrEmpty(Parent.WebAppUrl))
                        {
                            _webAppUrl = Parent.WebAppUrl;
                            return _webAppUrl;
                        }

                        if (!string.IsNullOrWhiteSpace(Parent.WebUrl))
                        {
                            _webAppUrl = UrlUtility.GetServerUrlFromUrl(Parent.WebUrl);
                            return _webAppUrl;
                        }

                        if (!string.IsNullOrWhiteSpace(Parent.Path))
                        {
                            _webAppUrl = UrlUtility.GetServerUrlFromUrl(Parent.Path);
                            return _webAppUrl;
                        }
                    }
                    return string.Empty;
                }
                catch (Exception)
                {
                    return string.Empty;
                }
            }

            set
            {
                // Stored as given; null or blank makes the getter fall back to resolving the value
                // again.
                _webAppUrl = value;
                OnPropertyChanged("WebAppUrl");
            }
        }

        TreeViewItem IDMFTreeViewItem.Item => currentTreeItem;

        [IgnoreDataMember]
        public IServer Server => string.IsNullOrWhiteSpace(WebAppUrl) ? null : ServerCollection.Current[WebAppUrl];

        [IgnoreDataMember]
        protected Server ServerObject => Server as Server;

        /// <summary>
        /// Compared with the settings thresholds in TriggerFilter; with the base value of 1, a
        /// filter is triggered only when a threshold is below 1.
        /// </summary>
        public virtual int ChildCount => 1;

        /// <summary>
        /// This tree item's parent item.
        /// It is common when setting up tree items, data populates from database then assigns parent, do not override caching accidentally.
        /// </summary>
        public TreeItemVM Parent
        {
            get
            {
                // An assigned parent is always preferred, so a parent set during setup is never
                // replaced by the tree search.
                if (_parent != null)
                {
                    return _parent;
                }

                // Before deserialization finishes, no lookup is tried.
                if (!IsDeserialized)
                {
                    return null;
                }

                // A found parent is cached; a null result is not, so the next read searches again.
                return _parent = FindParentTreeItemVmFromTree();
            }
            set
            {
                // Plain assignment with no change notification.
                _parent = value;
            }
        }

        IDMFTreeViewItem IDMFTreeViewItem.Parent => Parent;

        [DataMember]
        public virtual string Path
        {
            get { return _path; }
            set
            {
                // Equal values are ignored.
                if (value == _path)
                {
                    return;
                }

                // Null is stored as empty; setting null over an empty path still counts as a
                // change and notifies.
                _path = value ?? string.Empty;

                if (!string.IsNullOrWhiteSpace(_path) && string.IsNullOrWhiteSpace(_webAppUrl))
                {
                    // As with WebUrl, only the first non-blank path fills the web-application URL.
                    _webAppUrl = UrlUtility.GetServerUrlFromUrl(_path);
                }

                OnPropertyChanged("Path");
            }
        }

        [IgnoreDataMember]
        public virtual TreeItemTypes BaseItemType => TreeItemTypes.None;

        [IgnoreDataMember]
        internal bool IsRightClickItem
        {
            get { return _isRightClickItem; }
            set
            {
                // Only real changes update the Tag and notify.
                if (_isRightClickItem == value)
                {
                    return;
                }

                _isRightClickItem = value;

                if (currentTreeItem != null)
                {
                    //Used to know the Item we last right-clicked on when re-creating TreeItemViewModel upon refresh/disconnect/re-connect.
                    currentTreeItem.Tag = value ? "true" : "false";
                }

                OnPropertyChanged("IsRightClickItem");

                // Clearing the right-click flag also turns off its highlighting.
                if (!value)
                {
                    ShowRightClickHighlighting = false;
                }
            }
        }

        [IgnoreDataMember]
        public bool ShowRightClickHighlighting
        {
            // Highlighting shows only while the item is still the right-click item.
            get { return _showRightClickHighlighting && _isRightClickItem; }
            internal set
            {
                if (_showRightClickHighlighting == value)
                {
                    return;
                }

                _showRightClickHighlighting = value;
                OnPropertyChanged("ShowRightClickHighlighting");
            }
        }

        #region Construction

        /// <summary>
        /// Turned off during the URL-filtered branch of ReloadChildrenWithUrl so UpdateInfoPanel
        /// stays silent.
        /// </summary>
        private bool _allowInfoPanelUpdates = true;

        public TreeItemVM() { }

        /// <summary>
        /// Copies the parent's URLs into the backing fields directly, without notifications or URL
        /// derivation; it does not set Parent. Reading parent.WebAppUrl can resolve and cache that
        /// value on the parent.
        /// </summary>
        protected TreeItemVM(TreeItemVM parent) : this()
        {
            if (parent == null)
            {
                return;
            }

            if (!string.IsNullOrEmpty(parent.WebUrl))
            {
                _webUrl = parent.WebUrl;
            }

            if (!string.IsNullOrWhiteSpace(parent.WebAppUrl))
            {
                _webAppUrl = parent.WebAppUrl;
            }
        }

        #endregion

        #region Permissions

        /// <summary>
        /// A blocking call through the local service channel that sends this item to
        /// UpdatePermissions; if the delegate never runs, no permissions are returned.
        /// </summary>
        private SPBasePermissions GetEffectiveBasePermissions()
        {
            SPBasePermissions effectiveBasePermissions = default;

            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                effectiveBasePermissions = (SPBasePermissions)proxy.UpdatePermissions(this);
            });

            return effectiveBasePermissions;
        }

        /// <summary>
        /// Every requested bit must be present. For example, asking for A|B with only A granted
        /// gives A &amp; (A|B) = A, which is not A|B, so the result is false. Asking for zero is
        /// always true. Reading the permissions can trigger the lazy service call.
        /// </summary>
        public bool DoesUserHavePermissions(SPBasePermissions permissions)
        {
            return (EffectiveBasePermissions & permissions) == permissions;
        }

        /// <summary>
        /// Forwards to the SPBasePermissions overload by casting the same numeric value.
        /// </summary>
        public bool DoesUserHavePermissions(BasePermissions permissions)
        {
            return DoesUserHavePermissions((SPBasePermissions)permissions);
        }

        #endregion

        #region TreeItemVM navigation and search

        /// <summary>
        /// Searches direct children only, with case-sensitive ordinal name equality, and returns
        /// the first match.
        /// </summary>
        public bool TryFindChildByName(string name, out TreeItemVM match)
        {
            match = Children.FirstOrDefault(x => x.Name == name);
            return match != null;
        }

        /// <summary>
        /// Searches the whole subtree below this item; this item itself is not compared.
        /// </summary>
        public TreeItemVM FindItemByID(Guid itemID)
        {
            return FindItemByID(this, itemID);
        }

        /// <summary>
        /// Depth-first, pre-order search. A FavouriteRootVM is never returned even when its ID
        /// matches, but its subtree is still searched. Returns null when nothing matches.
        /// </summary>
        public TreeItemVM FindItemByID(TreeItemVM currentItem, Guid itemID)
        {
            TreeItemVM newItem = null;

            foreach (TreeItemVM contextTreeItem in currentItem.Children)
            {
                if (!(contextTreeItem is FavouriteRootVM) && itemID.Equals(contextTreeItem.ID))
                {
                    newItem = contextTreeItem;
                    break;
                }

                newItem = FindItemByID(contextTreeItem, itemID);
                if (newItem != null)
                {
                    break;
                }
            }

            return newItem;
        }

        /// <summary>
        /// Compares IDs only, so any item with the same ID matches, whatever its instance.
        /// </summary>
        public TreeItemVM FindItem(TreeItemVM itemToFind)
        {
            return FindItem(this, itemToFind);
        }

        /// <summary>
        /// Same walk as FindItemByID, using itemToFind.ID; itemToFind must not be null whenever
        /// there is a child to compare.
        /// </summary>
        public TreeItemVM FindItem(TreeItemVM currentItem, TreeItemVM itemToFind)
        {
            TreeItemVM newItem = null;

            foreach (TreeItemVM contextTreeItem in currentItem.Children)
            {
                if (!(contextTreeItem is FavouriteRootVM))
                {
                    if (itemToFind.ID.Equals(contextTreeItem.ID))
                    {
                        newItem = contextTreeItem;
                        break;
                    }
                }

                newItem = FindItem(contextTreeItem, itemToFind);
                if (newItem != null)
                {
                    break;
                }
            }

            return newItem;
        }

        /// <summary>
        /// Starts with this item, so it returns itself when it is already a T. It climbs through
        /// the visual tree, not the cached Parent, so in the local-service process it can only
        /// match this item.
        /// </summary>
        internal T FindParentOfType<T>() where T : TreeItemVM
        {
            TreeItemVM currentParent = this;

            while (currentParent != null)
            {
                var matchingParent = currentParent as T;

                if (matchingParent != null)
                {
                    return matchingParent;
                }

                currentParent = currentParent.FindParentTreeItemVmFromTree();
            }

            return null;
        }

        /// <summary>
        /// Like the overload above, but a T is returned only when the condition also holds; the
        /// condition never sees null.
        /// </summary>
        internal T FindParentOfType<T>(Func<T, bool> condition) where T : TreeItemVM
        {
            TreeItemVM currentParent = this;

            while (currentParent != null)
            {
                var matchingParent = currentParent as T;

                if (matchingParent != null && condition(matchingParent))
                {
                    return matchingParent;
                }

                currentParent = currentParent.FindParentTreeItemVmFromTree();
            }

            return null;
        }

        /// <summary>
        /// Searches only the direct Children.
        /// </summary>
        internal bool TryFindMatchingChild<T>(Func<T, T, bool> matchFunction, T matchSource, out T matchingChild) where T : TreeItemVM
        {
            return TryFindMatchingChild(Children, matchFunction, matchSource, out matchingChild);
        }

        /// <summary>
        /// Returns false without matching when the source, the collection or the match function is
        /// missing or the collection is empty; otherwise the first child of type T accepted by
        /// matchFunction(source, child) wins.
        /// </summary>
        protected static bool TryFindMatchingChild<T>(IList<TreeItemVM> collection, Func<T, T, bool> matchFunction, T matchSource, out T matchingChild) where T : TreeItemVM
        {
            matchingChild = null;

            if (matchSource == null)
            {
                return false;
            }

            if (collection == null || !collection.Any())
            {
                return false;
            }

            if (matchFunction == null)
            {
                return false;
            }

            foreach (var child in collection)
            {
                var potentialMatch = child as T;

                if (potentialMatch != null && matchFunction(matchSource, potentialMatch))
                {
                    matchingChild = potentialMatch;
                    break;
                }
            }

            return matchingChild != null;
        }

        #endregion

        #region Preload Helpers

        /// <summary>
        /// Direct children of type T only; the whole Path must equal url ignoring case, with no
        /// trailing-slash normalisation, so ".../lib/" does not match ".../lib".
        /// </summary>
        public bool TryFindItemByPath<T>(string url, out T item) where T : TreeItemVM
        {
            foreach (var child in Children)
            {
                var potentialDerived = child as T;

                if (potentialDerived == null)
                {
                    continue;
                }

                if (string.IsNullOrWhiteSpace(potentialDerived.Path))
                {
                    continue;
                }

                if (!potentialDerived.Path.Equals(url, StringComparison.OrdinalIgnoreCase))
                {
                    continue;
                }

                item = potentialDerived;
                return true;
            }

            item = null;
            return false;
        }

        /// <summary>
        /// Expands only non-null items whose children are already loaded; items still holding a
        /// placeholder are left collapsed.
        /// </summary>
        protected void ExpandAll<Type>(IList<Type> items) where Type : TreeItemVM
        {
            foreach (Type item in items)
            {
                if (item == null)
                {
                    continue;
                }

                if (item.HasDummyChild)
                {
                    continue;
                }

                item.IsExpanded = true;
            }
        }
        #endregion

        #region Loading

        /// <summary>
        /// Each call must be matched by HideLoading, or IsExpanding stays true and waiters never
        /// resume.
        /// </summary>
        protected void ShowLoading()
        {
            LoadChildrenDispatchCount += 1;
        }

        /// <summary>
        /// Reaching zero completes any pending WaitForLoadToComplete.
        /// </summary>
        protected void HideLoading()
        {
            LoadChildrenDispatchCount -= 1;
        }

        /// <summary>
        /// No-op in the base class.
        /// </summary>
        public virtual void Update()
        {
        }

        /// <summary>
        /// Shows the TreeFilter dialog modally. Cancelling restores the placeholder and collapses;
        /// accepting applies the choice and reloads. The dialog is closed on every path.
        /// </summary>
        public void FilterChildren()
        {
            TreeFilter filter = null;

            try
            {
                filter = new TreeFilter(this);

                if (currentTreeItem != null)
                {
                    WindowHelper.SetDialogOwner(currentTreeItem, filter);
                }

                filter.ShowDialog();

                // On cancel, an empty child list gets its placeholder back so the node can be
                // expanded again, and a still-unloaded node is collapsed.
                if (!filter.DialogResult)
                {
                    if (HasChildren && !Children.Any())
                    {
                        Children.Add(new DummyVM());
                    }

                    if (IsExpanded && HasDummyChild)
                    {
                        IsExpanded = false;
                    }

                    return;
                }

                // The content classes and text are taken from the dialog; UrlFilter is then
                // replaced with empty by the reload.
                Children?.Clear();
                ContentClassFilter = filter.ContentClassFilter.ToList();
                Filter = filter.FilterText;
                Trace.WriteInformation("Dispatcher has been invoked in TreeItemVM - FilterChildren.");

                // Blank text makes the reload skip filtering, which clears Filter and UrlFilter
                // but keeps the chosen content classes. The reload is sent through the dispatcher.
                DispatcherUtility.Invoke(() => { LoadChildrenAsyncWrapper(Filter, string.Empty, string.IsNullOrEmpty(Filter)); });
            }
            catch (Exception ex)
            {
                // On failure all filters are reset, the placeholder is restored and the node
                // collapses before the error box appears.
                ClearFilteredChildren();
                IsExpanded = false;

                Trace.WriteError(string.Format("Error filtering sites and libraries or folders. {0}", ex));
                DMFMessageBox.ShowError();
            }
            finally
            {
                filter?.Close();
            }
        }

        public void LoadChildren()
        {
            // Synchronous reload that keeps the current text and URL filters.
            LoadChildrenWrapper(Filter, UrlFilter, false);
        }

        /// <summary>
        /// Synchronous loading path, bracketed by ShowLoading and HideLoading in finally so the
        /// counter always balances.
        /// </summary>
        private void LoadChildrenWrapper(string filter, string urlFilter, bool skipFilter)
        {
            try
            {
                // Old children are removed first, so Load starts from an empty collection.
                Children.Clear();
                ShowLoading();

                if (skipFilter)
                {
                    // The synchronous path clears content classes as well as both text filters,
                    // unlike LoadChildrenAsyncWrapper.
                    ClearFilterValues();
                }
                else
                {
                    SetFilters(filter, urlFilter);
                }

                // Too many children for an unfiltered load opens the filter dialog instead of
                // loading.
                if (PreCheckFilterOnLoad && TriggerFilter(skipFilter))
                {
                    FilterChildren();
                    return;
                }

                Load(skipFilter);
                // A successful load clears the new-content marker.
                HasNewContent = false;
            }
            catch (FaultException<WebTimeOutFault> wex)
            {
                // A web time-out leads the user to the filter dialog to narrow the load instead of
                // failing.
                Trace.WriteWarning(wex.ToString());
                FilterChildren();
            }
            catch (Exception ex)
            {
                // Other failures reset filters and children, collapse the node, and rethrow to the
                // caller.
                ClearFilteredChildren();
                Trace.WriteError(ex.ToString());
                IsExpanded = false;
                throw;
            }
            finally
            {
                HideLoading();
            }
        }

        /// <summary>
        /// No-op in the base class; subclasses fill Children here.
        /// </summary>
        protected virtual void Load(bool skipFilter)
        {
        }

        public void ReLoadChildrenAsync()
        {
            // Reloads in the background with the current text and URL filters.
            Children?.Clear();
            LoadChildrenAsyncWrapper(Filter, UrlFilter, false);
        }

        public void LoadChildrenAsync()
        {
            // Clears both text filters but does not skip filtering, so TriggerFilter uses the
            // NodestoTrigger threshold.
            LoadChildrenAsyncWrapper(string.Empty, string.Empty, false);
        }

        public void LoadChildrenAsync(bool skipFilter)
        {
            // With skipFilter true, the larger NodestoBlock threshold applies in TriggerFilter.
            LoadChildrenAsyncWrapper(string.Empty, string.Empty, skipFilter);
        }

        public void LoadChildrenFilteredAsync(string filter)
        {
            // Loads with this text filter and an empty URL filter.
            LoadChildrenAsyncWrapper(filter, string.Empty, false);
        }

        public void LoadChildrenUrlFilteredAsync(string urlFilter)
        {
            // Loads with this URL filter and an empty text filter.
            LoadChildrenAsyncWrapper(string.Empty, urlFilter, false);
        }

        /// <summary>
        /// Does not call ShowLoading itself; the counter is raised by ExecuteBackgroundWorker. The
        /// HideLoading calls in the catch blocks cannot push it below zero because the setter
        /// clamps it.
        /// </summary>
        private void LoadChildrenAsyncWrapper(string filter, string urlFilter, bool skipFilter)
        {
            try
            {
                Children.Clear();
                if (skipFilter)
                {
                    // Skipping resets only the text and URL filters; content classes are kept.
                    Filter = string.Empty;
                    UrlFilter = string.Empty;
                }
                else
                {
                    SetFilters(filter, urlFilter);
                }

                // Same threshold check as the synchronous path: a large unfiltered node opens the
                // filter dialog.
                if (PreCheckFilterOnLoad && TriggerFilter(skipFilter))
                {
                    FilterChildren();
                    return;
                }

                // The subclass hook decides the worker argument and starts the worker.
                LoadWithBackgroundWorker(skipFilter);
            }
            catch (FaultException<WebTimeOutFault> wex)
            {
                Trace.WriteWarning(wex.ToString());
                FilterChildren();
                HideLoading();
            }
            catch (Exception ex)
            {
                ClearFilteredChildren();
                Trace.WriteError(ex.ToString());
                HideLoading();
                IsExpanded = false;
                throw;
            }
        }

        /// <summary>
        /// No-op in the base class.
        /// </summary>
        protected virtual void LoadWithBackgroundWorker(bool skipFilter)
        {
        }

        /// <summary>
        /// Runs DoWork on the worker with args; completion comes back through
        /// BackgroundWorker_WorkCompleted, which lowers the counter again.
        /// </summary>
        protected void ExecuteBackgroundWorker(object args)
        {
            try
            {
                // The worker is reused, and handlers are attached for each run because the
                // completion handler removes them, so they do not pile up over repeated loads.
                _backgroundWorker ??= new BackgroundWorker();
                _backgroundWorker.DoWork += BackgroundWorker_DoWork;
                _backgroundWorker.RunWorkerCompleted += BackgroundWorker_WorkCompleted;

                ShowLoading();
                // RunWorkerAsync throws if the worker is still busy; the catch then lowers the
                // counter, resets filters and children, and rethrows.
                _backgroundWorker.RunWorkerAsync(args);
            }
            catch (Exception ex)
            {
                HideLoading();
                ClearFilteredChildren();
                Trace.WriteError(ex.ToString());
                throw;
            }
        }

        /// <summary>
        /// Runs on a worker thread; it receives the argument passed to ExecuteBackgroundWorker in
        /// e.Argument and returns its result in e.Result.
        /// </summary>
        protected virtual void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
        }

        /// <summary>
        /// Completion handler: it returns to the main thread, sends the outcome to one of three
        /// hooks, tidies placeholders and the expansion state, then lowers the load counter and
        /// detaches itself.
        /// </summary>
        private async void BackgroundWorker_WorkCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();

                if (e.Error != null)
                {
                    // An error with an empty message goes to the unknown-error hook; any other
                    // error goes to the error hook with its message.
                    if (string.IsNullOrEmpty(e.Error.Message))
                    {
                        BackgroundWorker_WorkCompletedUnknownError(e);
                    }
                    else
                    {
                        BackgroundWorker_WorkCompletedError(e, e.Error, e.Error.Message);
                    }
                }
                else
                {
                    // Success also clears the new-content marker.
                    LoadAsync_WorkCompletedOk(e);
                    HasNewContent = false;
                }

                // Placeholders are removed only when real children arrived, so an empty result
                // keeps one placeholder and the node reads as collapsed.
                RemoveDummyChildren();
                // The field is written directly and the change raised by hand, so an override of
                // the IsExpanded setter is not called here.
                _isExpanded = !HasDummyChild;
                OnPropertyChanged("IsExpanded");
            }
            catch (Exception ex)
            {
                // Failures in the hooks reset the node and are logged, not rethrown, because this
                // handler is async void.
                ClearFilteredChildren();
                Trace.WriteError(ex.ToString());
            }
            finally
            {
                // Lowering the counter in finally releases WaitForLoadToComplete even after a
                // failure.
                HideLoading();

                if (_backgroundWorker != null)
                {
                    _backgroundWorker.DoWork -= BackgroundWorker_DoWork;
                    _backgroundWorker.RunWorkerCompleted -= BackgroundWorker_WorkCompleted;
                }
            }
        }

        /// <summary>
        /// No-op in the base class; the results to apply are in e.Result.
        /// </summary>
        protected virtual void LoadAsync_WorkCompletedOk(RunWorkerCompletedEventArgs e)
        {
        }

        /// <summary>
        /// No-op in the base class.
        /// </summary>
        protected virtual void BackgroundWorker_WorkCompletedError(RunWorkerCompletedEventArgs e, Exception ex, string errorMessage)
        {
        }

        /// <summary>
        /// No-op in the base class.
        /// </summary>
        protected virtual void BackgroundWorker_WorkCompletedUnknownError(RunWorkerCompletedEventArgs e)
        {
        }

        /// <summary>
        /// An empty child list becomes a collapsed node with one placeholder, so it can be expanded
        /// and loaded again.
        /// </summary>
        protected void VerifyChildrenExist()
        {
            if (Children.Any())
            {
                return;
            }

            IsExpanded = false;
            Children.Add(new DummyVM());
        }

        /// <summary>
        /// Does nothing while _allowInfoPanelUpdates is off, or when there is no container to raise
        /// the event from.
        /// </summary>
        protected void UpdateInfoPanel()
        {
            if (!_allowInfoPanelUpdates)
            {
                return;
            }

            // The panel is hidden unless the node is filtered and has only placeholders or no
            // children; in that case it shows the no-matches message.
            if (!IsFiltered || Children.Any(c => !(c is DummyVM)))
            {
                currentTreeItem?.RaiseEvent(new RoutedEventArgs(Events.InformationPanelEvents.HideEvent, this));
            }
            else
            {
                currentTreeItem?.RaiseEvent(new Events.InformationPanelRoutedEventArgs(Events.InformationPanelEvents.ShowEvent, this, new InformationPanelModel(string.Empty, DMFLanguageCentre._NoFilterMatches())));
            }
        }

        /// <summary>
        /// With one child or none nothing changes, so a lone placeholder stays. For example,
        /// [Dummy, A, B] becomes [A, B], and [Dummy, Dummy] becomes empty.
        /// </summary>
        internal void RemoveDummyChildren()
        {
            if (Children.Count <= 1)
            {
                return;
            }

            // Removal works on a ToList snapshot, since changing the collection while enumerating
            // it would throw.
            foreach (DummyVM dummyItem in Children.Where(c => c is DummyVM).ToList())
            {
                Children.Remove(dummyItem);
            }
        }

        /// <summary>
        /// Clearing the content-class list in place raises no ContentClassFilter notification; the
        /// Filter and UrlFilter setters still announce IsFiltered.
        /// </summary>
        public virtual void ClearFilterValues()
        {
            ContentClassFilter.Clear();
            Filter = string.Empty;
            UrlFilter = string.Empty;
        }

        /// <summary>
        /// Goes through the public setters, so null becomes empty and notifications fire.
        /// </summary>
        private void SetFilters(string filter, string urlFilter)
        {
            Filter = filter;
            UrlFilter = urlFilter;
        }

        /// <summary>
        /// Content classes are copied into this item's own list, not shared, before the text and
        /// URL filters are copied.
        /// </summary>
        public virtual void SetFilters(TreeItemVM fromTreeItem)
        {
            ContentClassFilter = fromTreeItem.ContentClassFilter;
            SetFilters(fromTreeItem.Filter, fromTreeItem.UrlFilter);
        }

        public virtual void ClearFilters()
        {
            // Records the expansion state before ClearFilteredChildren collapses the node.
            bool previouslyExpanded = IsExpanded;
            ClearFilteredChildren();

            if (!previouslyExpanded)
            {
                return;
            }

            // Re-expands a node that was open before, now showing only its placeholder.
            IsExpanded = true;
        }

        /// <summary>
        /// Leaves the node collapsed, with no filters and a single placeholder when it can have
        /// children, and drops the list cache for its Path.
        /// </summary>
        private void ClearFilteredChildren()
        {
            ClearFilterValues();

            Children.Clear();
            if (HasChildren || IsLite)
            {
                Children.Add(new DummyVM());
            }

            // The cached list context for this path is invalidated so the next load does not reuse
            // filtered data.
            ListContextCache.Invalidate(Path);

            IsExpanded = false;
        }

        /// <summary>
        /// Decides whether a load must go through the filter dialog. For example, with ChildCount
        /// 600, NodestoTrigger 500 and NodestoBlock 1000, an unfiltered normal load gives 600 &gt;
        /// 500, so the dialog opens; submitting blank text reloads with showAll, and 600 &gt; 1000
        /// is false, so everything loads. At 1200 the dialog opens again.
        /// </summary>
        protected virtual bool TriggerFilter(bool showAll)
        {
            if (!showAll)
            {
                return ChildCount > DMFSettings.Current.NodestoTrigger.Value && !IsFiltered;
            }

            return ChildCount > DMFSettings.Current.NodestoBlock.Value && !IsFiltered;
        }

        /// <summary>
        /// Compares two semicolon-separated change tokens by their fourth part. For example,
        /// "a;b;c;10;e" against "a;b;c;12;e" gives 12 &gt; 10, so true.
        /// </summary>
        internal bool IsChangeTokenMoreRecent(string existingChangeToken, string changeTokenToCompare)
        {
            // A blank existing token counts as older than any non-blank new token.
            if (string.IsNullOrWhiteSpace(existingChangeToken))
            {
                return !string.IsNullOrWhiteSpace(changeTokenToCompare);
            }

            if (string.IsNullOrWhiteSpace(changeTokenToCompare))
            {
                return false;
            }

            string[] tokenSeparator = { ";" };
            string[] existingTokenComponents = existingChangeToken.Split(tokenSeparator, StringSplitOptions.None);
            string[] tokenComponentsToCompare = changeTokenToCompare.Split(tokenSeparator, StringSplitOptions.None);

            // Tokens must both have exactly five parts; any other shape is reported as not newer.
            if (existingTokenComponents.Length != tokenComponentsToCompare.Length)
            {
                return false;
            }

            if (existingTokenComponents.Length != 5)
            {
                return false;
            }

            string existingItemRevision = existingTokenComponents[3];
            string changeTokenItemRevision = tokenComponentsToCompare[3];

            // The revision parts are parsed with the current culture; text that does not parse
            // gives false.
            if (!double.TryParse(existingItemRevision, out double existingItemId))
            {
                return false;
            }

            if (!double.TryParse(changeTokenItemRevision, out double itemIdToCompare))
            {
                return false;
            }

            return itemIdToCompare > existingItemId;
        }

        /// <summary>
        /// Walks down from this item towards url and returns the selected item together with the
        /// path of items from this one to it. Failures return a null item with a path of this item
        /// only.
        /// </summary>
        internal virtual async Task<(TreeItemVM selectedTreeItem, IList<TreeItemVM> selectedPath)>
            NavigateToChildItemAsync(string url, bool loadAllChildren, bool selectItemOnNavigation)
        {
            try
            {
                // A trailing slash is dropped and null becomes empty, so later comparisons never
                // meet null.
                url = url?.TrimEnd('/') ?? string.Empty;
                Trace.WriteInformation("Attempting to match targetUrl:" + url);

                // An exact match with this item, ignoring case and a trailing slash, ends the
                // search here after any filter is cleared.
                if (!string.IsNullOrWhiteSpace(Path) && url.Equals(Path.TrimEnd('/'), StringComparison.OrdinalIgnoreCase))
                {
                    Trace.WriteInformation("Exact match found with TreeItem Path:" + Path + " Selecting Item");

                    if (IsFiltered)
                    {
                        //Search Current Item.
                        ClearFilteredChildren();
                    }
                    HighlightOrSelect(selectItemOnNavigation);
                    return (this, new List<TreeItemVM> { this });
                }

                Trace.WriteInformation("Not an exact match with TreeItem Path:" + Path + " searching Item Children.");

                // A node with no children and no filter cannot be searched further, so the
                // restricted-location lookup is tried. A placeholder counts as a child, so
                // unloaded nodes carry on.
                if (Children.Count <= 0 && !IsFiltered)
                {
                    Trace.WriteInformation("TreeItem Children is 0 or less and Item is not filtered. Cannot search children.");

                    return await NavigateToRestrictedLocation(url, selectItemOnNavigation);
                }

                //Children may have expanded without this method, but we now have a Url value that requires us to update children.
                bool childrenHaveBeenReloaded = false;
                // A placeholder means the children are not loaded yet, so they are loaded,
                // narrowed towards url when needed.
                if (HasDummyChild)
                {
                    Trace.WriteInformation("TreeItem has a DummyChild. Reloading Children using Url filtering.");

                    await ReloadChildrenWithUrl(url, loadAllChildren);

                    childrenHaveBeenReloaded = true;
                }

                (TreeItemVM selectedItem, IList<TreeItemVM> selectedPath) = await NavigateToExistingChildItemAsync(url, loadAllChildren, selectItemOnNavigation);

                // A non-null item ends the search; its path was built by the child search.
                if (selectedItem != null)
                {
                    return (selectedItem, selectedPath);
                }

                // After a fresh load there is nothing else to reveal, so the restricted lookup is
                // the last resort.
                if (childrenHaveBeenReloaded)
                {
                    Trace.WriteInformation("No potential match found (after Url filtering). Cannot find desired Node.");

                    return await NavigateToRestrictedLocation(url, selectItemOnNavigation);
                }

                // Without a filter nothing can be hidden, so the restricted lookup is the last
                // resort.
                if (!IsFiltered)
                {
                    Trace.WriteInformation("Current Item is not filtered and no potential match found. Cannot find desired Node.");

                    return await NavigateToRestrictedLocation(url, selectItemOnNavigation);
                }

                Trace.WriteInformation("Current Item is filtered and may be hiding desired Node. Attempting to add Node.");

                //We cannot rely on Url's for potential target nodes so we use a filter and then reuse contents already loaded in a more recent UrlFilter to re-populate Children.
                var existingChildren = Children.ToList();

                // The children are reloaded with a URL filter that targets url; the saved list
                // lets loaded siblings keep their children.
                await ReloadChildrenWithUrl(url, loadAllChildren);

                // The newly loaded set is merged with the saved children, and its candidate
                // ancestor of url is picked out.
                var matchingItem = ConsolidateAndFindPotentialMatchInNewCollection(url, Children, existingChildren);

                if (matchingItem == null)
                {
                    Trace.WriteInformation("No potential match found. Cannot find desired Node. Ensure the Url:" + url + " is valid and permissions are set correctly.");
                    return await NavigateToRestrictedLocation(url, selectItemOnNavigation);
                }

                Trace.WriteInformation("Potential match found with TreeItem Path:" + matchingItem.Path + " searching Item & Children.");
                // Expands this item now that a candidate child has been found.
                IsExpanded = true;

                (selectedItem, selectedPath) = await NavigateToExistingChildItemAsync(url, loadAllChildren, selectItemOnNavigation);

                // A deeper match is expanded along the way, while the matched target itself stays
                // collapsed.
                if (selectedItem != null)
                {
                    //If we reloaded children using an unfiltered UrlFilter and found a match with a TreeItem below current matchingItem (e.g. /MarketingDocuments/1.0 but including child folders 1.0.1 and items)...
                    //Ensure we highlight the last matching matchingItem item level not just the top matchingItem. Expand it and ensure correct children are reloaded.
                    matchingItem.IsExpanded = selectedItem != matchingItem;
                    // Marks the deeper match that was found.
                    selectedItem.HighlightOrSelect(selectItemOnNavigation);

                    return (selectedItem, selectedPath);
                }

                Trace.WriteInformation("Exact match not found in Item. Selecting closest matching Item.");

                // Without an exact match, the closest ancestor is marked, collapsed and cleared of
                // filters, and returned as the result.
                matchingItem.HighlightOrSelect(selectItemOnNavigation);
                matchingItem.IsExpanded = false;
                matchingItem.ClearFilters();

                return (matchingItem, new List<TreeItemVM> { this, matchingItem });
            }
            catch (Exception ex)
            {
                // Any failure clears this item's filters and returns no selection.
                ClearFilters();
                Trace.WriteError(string.Format("Error navigating to URL. {0} .{1}", url, ex));
                return (null, new List<TreeItemVM> { this });
            }
        }

        /// <summary>
        /// Only the first child whose path leads to url is tried. Its result decides the outcome,
        /// and this item is put at the front of the returned path. The recursive call always
        /// returns a non-null path, so the Insert cannot meet null.
        /// </summary>
        private async Task<(TreeItemVM selectedTreeItem, IList<TreeItemVM> selectedPath)> NavigateToExistingChildItemAsync(string url, bool loadAllChildren, bool selectItemOnNavigation)
        {
            foreach (TreeItemVM item in Children)
            {
                if (item.ContainsChildrenWithUrl(url))
                {
                    Trace.WriteInformation("Potential match found with TreeItem Path:" + item.Path + " searching Item & Children.");
                    IsExpanded = true;

                    (TreeItemVM selectedItem, IList<TreeItemVM> selectedPath) = await item.NavigateToChildItemAsync(url, loadAllChildren, selectItemOnNavigation);
                    selectedPath.Insert(0, this);

                    if (selectedItem != null)
                    {
                        // Items between this one and the target are expanded; the target itself
                        // stays collapsed.
                        item.IsExpanded = selectedItem != item;
                        selectedItem.HighlightOrSelect(selectItemOnNavigation);
                        return (selectedItem, selectedPath);
                    }

                    Trace.WriteInformation("Exact match not found in Item Children. Selecting closest matching Item:" + Path + ".");

                    // If the child could not reach url, the child itself is returned as the
                    // closest match, marked, collapsed and with its filters cleared.
                    item.HighlightOrSelect(selectItemOnNavigation);
                    item.IsExpanded = false;
                    item.ClearFilters();
                    return (item, selectedPath);
                }
            }

            Trace.WriteInformation("Could not find a child item with path starting with: '" + url + "'.");

            // When no child leads to url, both values are null; callers check the item before
            // using the path.
            return (null, null);
        }

        /// <summary>
        /// Keeps the first new item that leads to url. Every other new item with a path stays only
        /// if an item with the same path was there before, and then takes back its saved children.
        /// Items without a path are kept as they are. For example, saved [A, B] and new [C (leads
        /// to url), A, D] become [C, A], with A's old children restored.
        /// </summary>
        private static TreeItemVM ConsolidateAndFindPotentialMatchInNewCollection(string url, ICollection<TreeItemVM> newCollection, IList<TreeItemVM> existingCollection)
        {
            bool matchFound = false;
            TreeItemVM matchingItem = null;

            List<TreeItemVM> itemsToRemove = new List<TreeItemVM>();

            foreach (TreeItemVM item in newCollection)
            {
                if (!matchFound && item.ContainsChildrenWithUrl(url))
                {
                    matchFound = true;
                    matchingItem = item;
                    continue;
                }

                // The new item's path is trimmed of slashes at both ends; saved paths are trimmed
                // at the end only.
                string itemPath = item.Path?.Trim('/');

                if (string.IsNullOrWhiteSpace(itemPath))
                {
                    continue;
                }

                var existingMatchingItem = existingCollection.FirstOrDefault(c => itemPath.Equals(c?.Path?.TrimEnd('/'), StringComparison.OrdinalIgnoreCase));

                if (existingMatchingItem == null)
                {
                    itemsToRemove.Add(item);
                    continue;
                }

                item.RestoreSavedTreeItemVmChildren(existingMatchingItem);
            }

            // Removal waits until after the loop, because the collection cannot change while it is
            // being enumerated.
            foreach (TreeItemVM itemToRemove in itemsToRemove)
            {
                newCollection.Remove(itemToRemove);
            }

            return matchingItem;
        }

        /// <summary>
        /// True when url equals Path ignoring case, or starts with Path and the segment at Path's
        /// last position matches Path's last segment. For example, Path ".../Docs" with url
        /// ".../Docs2/x" starts the same, but the segment "Docs2" is not "Docs", so it is false;
        /// ".../Docs/x" gives true.
        /// </summary>
        protected virtual bool ContainsChildrenWithUrl(string url)
        {
            string thisPath = Path;

            if (string.IsNullOrWhiteSpace(thisPath))
            {
                return false;
            }

            // url must not be null here; NavigateToChildItemAsync turns null into an empty string
            // before it gets this far.
            if (url.Equals(Path, StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            if (!url.StartsWith(thisPath, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }

            string[] urlSegments = url.Split(new[] { "/" }, StringSplitOptions.None);
            string[] itemSegments = thisPath.Split(new[] { "/" }, StringSplitOptions.None);

            // An item path with more segments than url cannot lead to it.
            if (itemSegments.Length > urlSegments.Length)
            {
                return false;
            }

            int finalIndex = itemSegments.Length - 1;
            return itemSegments[finalIndex].Equals(urlSegments[finalIndex], StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Clears the children and every filter, then loads either everything or only the branch
        /// leading to targetCompareUrl, and waits until the load counter returns to zero.
        /// </summary>
        private async Task ReloadChildrenWithUrl(string targetCompareUrl, bool loadAllChildren)
        {
            Children.Clear();
            ClearFilterValues();

            bool triggerFilter = TriggerFilter(false);

            // A full load is used only when all children were asked for and the child count is
            // under the trigger threshold.
            if (loadAllChildren && !triggerFilter)
            {
                LoadChildrenAsync(false);
                await WaitForLoadToComplete();
                return;
            }

            string nextPathComponent = GetNextPathComponent(Path, targetCompareUrl);

            // When there is no further segment and no threshold is exceeded, a full load is done.
            if (string.IsNullOrWhiteSpace(nextPathComponent) && !triggerFilter)
            {
                LoadChildrenAsync(false);
                await WaitForLoadToComplete();
                return;
            }

            //Do not update panel (or cause it to show warnings).
            _allowInfoPanelUpdates = false;
            // Otherwise, covering a threshold hit even with a blank segment, the load uses a URL
            // filter while the info panel is silenced.
            await LoadChildrenUsingNextPathComponentWithUrlFilter(nextPathComponent);
            _allowInfoPanelUpdates = true;
        }

        protected virtual async Task LoadChildrenUsingNextPathComponentWithUrlFilter(string nextPathComponent)
        {
            string urlFilter = Path.TrimEnd('/') + "/" + nextPathComponent;
            LoadChildrenUrlFilteredAsync(urlFilter);
            await WaitForLoadToComplete();
        }

        /// <summary>
        /// Uses the segment as an ordinary text filter instead of a URL filter.
        /// </summary>
        protected async Task LoadChildrenUsingNextPathComponentNormalFilter(string nextPathComponent)
        {
            LoadChildrenFilteredAsync(nextPathComponent);
            await WaitForLoadToComplete();
        }

        /// <summary>
        /// Last step of navigation. Only for a url under this item's Path, it asks the local
        /// service about the location; if the location is navigable, CreateRestrictedLocationVm
        /// builds display items for it. The base hook builds none, so the base class returns no
        /// item and an empty path there.
        /// </summary>
        protected async Task<(TreeItemVM selectedTreeItem, IList<TreeItemVM> selectedPath)>
            NavigateToRestrictedLocation(string url, bool selectItemOnNavigation)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(Path))
                {
                    return (null, new List<TreeItemVM> { this });
                }

                // A url that does not start with this Path, ignoring case, is outside this item
                // and is not looked up.
                if (!url.StartsWith(Path, StringComparison.OrdinalIgnoreCase))
                {
                    return (null, new List<TreeItemVM> { this });
                }

                RestrictedLocationInfo locationInfo = null;
                await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy =>
                {
                    locationInfo = await proxy.GetRestrictedLocationInfo(url);
                });

                // A missing or non-navigable location ends the lookup with no selection.
                if (locationInfo == null || !locationInfo.IsNavigable)
                {
                    return (null, new List<TreeItemVM> { this });
                }

                (TreeItemVM restrictedLocationParentDisplayItem, IList<TreeItemVM> restrictedLocationPath) = CreateRestrictedLocationVm(locationInfo);

                if (restrictedLocationParentDisplayItem == null)
                {
                    return (null, new List<TreeItemVM>());
                }

                // Makes sure the returned path starts with this item.
                if (restrictedLocationPath.FirstOrDefault() != this)
                {
                    restrictedLocationPath.Insert(0, this);
                }

                restrictedLocationParentDisplayItem.HighlightOrSelect(selectItemOnNavigation);
                return (restrictedLocationParentDisplayItem, restrictedLocationPath);
            }
            catch (Exception ex)
            {
                // Failures are logged at information level and give no selection.
                Trace.WriteInformation(ex.ToString());
                return (null, new List<TreeItemVM> { this });
            }
        }

        /// <summary>
        /// Hook for subclasses; the base returns no item and an empty path.
        /// </summary>
        internal virtual (TreeItemVM restrictedLocationParentDisplayItem, IList<TreeItemVM> restrictedLocationPath)
            CreateRestrictedLocationVm(RestrictedLocationInfo locationInfo)
        {
            return (null, new List<TreeItemVM>());
        }

        /// <summary>
        /// Only a later change of LoadChildrenDispatchCount that leaves it at zero completes the
        /// new waiter, so this must be awaited while a load is still counted.
        /// </summary>
        protected async Task WaitForLoadToComplete()
        {
            var newCompletionSource = new TaskCompletionSource<bool>();
            var completionTask = newCompletionSource.Task;

            // An earlier waiter is released with false, so two overlapping waits cannot both hang
            // on one completion source.
            _waitForLoadTaskCompletionSource?.SetResult(false);
            _waitForLoadTaskCompletionSource = newCompletionSource;

            await completionTask;
        }

        /// <summary>
        /// Copies the saved item's filters, then moves its loaded children in, but only when this
        /// item shows a placeholder and the saved one does not; the child objects are reused, not
        /// copied.
        /// </summary>
        private void RestoreSavedTreeItemVmChildren(TreeItemVM savedItem)
        {
            SetFilters(savedItem);

            if (savedItem.Children.FirstOrDefault() is DummyVM)
            {
                //Do not overwrite existing Children with Dummy vm.
                return;
            }

            if (!(Children.FirstOrDefault() is DummyVM))
            {
                return;
            }

            Children.Clear();
            foreach (var child in savedItem.Children)
            {
                Children.Add(child);
            }
        }

        protected static string GetNextPathComponent(string itemPath, string targetUrl)
        {
            if (string.IsNullOrWhiteSpace(targetUrl) || string.IsNullOrWhiteSpace(itemPath))
            {
                return string.Empty;
            }

            string trimmedTargetUrl = targetUrl.TrimEnd('/');
            string trimmedPath = itemPath.TrimEnd('/');

            var targetUrlComponents = trimmedTargetUrl.Split(new[] { "/" }, StringSplitOptions.None);
            var pathComponents = trimmedPath.Split(new[] { "/" }, StringSplitOptions.None);

            if (pathComponents.Length >= targetUrlComponents.Length || targetUrlComponents.Length <= 1)
            {
                return string.Empty;
            }

            return targetUrlComponents[pathComponents.Length];
        }

        #endregion

        #region Copy

        IDMFTreeViewItem IDMFTreeViewItem.Copy()
        {
            // The copy comes from CopyObject and is cast back to the interface.
            return (IDMFTreeViewItem)DMFUtilities.Serializer.CopyObject(this);
        }

        #endregion

        #region Visual Tree/Tooltip

        internal bool TryFindParentTreeItemVmFromTree(out TreeItemVM parentTreeItemVm)
        {
            // True only when a visual-tree parent was found.
            parentTreeItemVm = FindParentTreeItemVmFromTree();
            return parentTreeItemVm != null;
        }

        /// <summary>
        /// Looks for the parent item through the WPF visual tree, blocking on the dispatcher; it
        /// returns null in the local-service process, when there is no container, or when no parent
        /// TreeViewItem exists.
        /// </summary>
        internal TreeItemVM FindParentTreeItemVmFromTree()
        {
            TreeItemVM parentVm = null;

            if (s_isLocalService) //Local service does not support Dispatcher.Invoke.
            {
                return null;
            }

            DispatcherUtility.Invoke(() =>
            {
                if (currentTreeItem == null)
                {
                    return;
                }

                if (!VisualHelper.TryGetParent(currentTreeItem, out TreeViewItem parentTreeViewItem))
                {
                    return;
                }

                if (parentTreeViewItem.DataContext is TreeItemVM treeItemParent)
                {
                    parentVm = treeItemParent;
                }

                // When both the data context and the header hold an item, the header wins.
                if (parentTreeViewItem.Header is TreeItemVM header)
                {
                    parentVm = header;
                }
            });

            return parentVm;
        }

        #endregion

        #region Action

        public void Select()
        {
            if (IsSelected)
            {
                return; //This will prevent multiple requests to select and expand the treeitem by notifying a change in IsSelected
            }

            IsSelected = true;
        }

        /// <summary>
        /// Only ever sets selection or highlight; it never clears either.
        /// </summary>
        public void HighlightOrSelect(bool selectItemOnNavigation)
        {
            if (selectItemOnNavigation)
            {
                Select();
                return;
            }

            if (IsHighlighted)
            {
                return;
            }

            IsHighlighted = true;
        }

        public void Retry()
        {
            // The field is reset without notification, so only the change to true is raised, which
            // asks the view to expand the item again.
            Select();
            _isExpanded = false;
            IsExpanded = true;
        }

        #endregion

        #region Clone

        /// <summary>
        /// https://stackoverflow.com/questions/6648795/simple-way-for-copying-shallow-properties-from-one-object-to-another-in-c-sharp
        /// Please note, This is a shallow reflection copy. Review the link above to allow for more complex scenarios if required.
        /// </summary>
        /// <returns></returns>
        public virtual object Clone()
        {
            // Always builds a plain TreeItemVM, so a subclass that must keep its own type has to
            // override Clone.
            var clone = new TreeItemVM();
            TreeItemVMExtensions.ReflectionCopyProperties(this, clone);

            return clone;
        }

        #endregion

        #region InsertByOrder

        public void InsertChildByAlphabeticalOrder(TreeItemVM childToAdd)
        {
            VisualHelper.InsertByOrder(Children, childToAdd, AlphabeticalOrderCompare);
            // Parent is set after insertion.
            childToAdd.Parent = this;
        }

        protected static bool AlphabeticalOrderCompare(TreeItemVM a, TreeItemVM b)
        {
            // True when a sorts after b, ignoring case.
            return string.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase) > 0;
        }

        #endregion

        #region Filter

        /// <summary>
        /// A NullFilter without an error is the normal result; an invalid-item filter is returned
        /// only for a navigable item whose web-application URL has no registered server.
        /// </summary>
        public virtual ItemFilter CreateFilter()
        {
            try
            {
                if (!SupportsNavigation)
                {
                    return new NullFilter();
                }

                if (!string.IsNullOrEmpty(WebAppUrl) && ServerCollection.Current[WebAppUrl] == null)
                {
                    return CreateInvalidItemFilter();
                }

                return new NullFilter();
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
                // After a failure, only items that can navigate get the invalid-item message.
                return CanNavigate ? CreateInvalidItemFilter() : new NullFilter();
            }
        }

        internal ItemFilter CreateInvalidItemFilter()
        {
            TryFindParentTreeItemVmFromTree(out var parentItem); //Using Dispatch.Invoke not safe within this method.

            // Items under a favourites group or root get the delete-favourite message; all others
            // get the location-not-found text from the application resources.
            if (parentItem is FavouriteGroupVM || parentItem is FavouriteRootVM)
            {
                return new NullFilter { ErrorMessage = DMFLanguageCentre._DeleteFavourite() };
            }

            return new NullFilter { ErrorMessage = System.Windows.Application.Current.Resources["_DMF_LocationNotFoundOrNoAccess"].ToString() };
        }

        #endregion

        #region Show changes

        /// <summary>
        /// No-op in the base class; subclasses call SetCheckForChangesResults.
        /// </summary>
        internal virtual void CheckForChanges()
        {
        }

        protected void SetCheckForChangesResults(bool hasNewContent)
        {
            // Unchanged results do nothing and skip the dispatcher call.
            if (HasNewContent == hasNewContent)
            {
                return;
            }

            DispatcherUtility.Invoke(() =>
            {
                HasNewContent = hasNewContent;

                // New content on a node with no children and no placeholder collapses it and adds
                // a placeholder, so Expanded loads it again.
                if (!HasNewContent || HasDummyChild || Children.Any())
                {
                    return;
                }

                IsExpanded = false;
                Children.Add(new DummyVM());
            });
        }

        #endregion

        #region PrepForSave

        /// <summary>
        /// Breaks the parent links and UI container references throughout the subtree; after
        /// deserialization, Parent can find them again through the visual tree.
        /// </summary>
        protected override void PrepForDiskSave()
        {
            _parent = null;
            currentTreeItem = null;

            foreach (var child in Children)
            {
                child.PrepForDiskSave();
            }
        }

        #endregion

        #region TreeItem Validation

        internal virtual Task<bool> Validate()
        {
            // Every item is valid in the base class.
            return Task.FromResult(true);
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Starts loading the permissions in the background. Once the value exists, notifications
        /// and the callback run through the dispatcher. Returns true when the value was not
        /// available at once, meaning a load is pending.
        /// </summary>
        internal virtual bool EnsureEffectiveBasePermissions(Action afterValueCreationAction)
        {
            LazyEffectiveBasePermissions.EnsureValueCreatedAsync(out bool valueWasImmediatelyAvailable, () =>
            {
                DispatcherUtility.BeginInvoke(() =>
                {
                    OnPropertyChanged("EffectiveBasePermissions");
                    OnPropertyChanged("PermissionsHasLoaded");
                    afterValueCreationAction?.Invoke();
                });
            });

            return !valueWasImmediatelyAvailable;
        }

        /// <summary>
        /// Starts a background load only for a navigable, expanded node whose children are unloaded
        /// or empty and that is not already loading.
        /// </summary>
        internal void Expanded()
        {
            if (!CanNavigate)
            {
                return;
            }

            if (!IsExpanded)
            {
                return;
            }

            if (!HasDummyChild && Children.Any())
            {
                return;
            }

            if (IsExpanding)
            {
                return;
            }

            LoadChildrenAsyncWrapper(Filter, UrlFilter, false);
        }

        /// <summary>
        /// The load counter is raised for the hook's duration; failures are logged, not rethrown.
        /// </summary>
        internal virtual async Task ExpandingAsync()
        {
            try
            {
                ShowLoading();
                await ExpandingInternalAsync();
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
            }
            finally
            {
                HideLoading();
            }
        }

        protected virtual Task ExpandingInternalAsync()
        {
            // Completes at once in the base class.
            return Task.FromResult<object>(null);
        }

        #endregion

        #region Dispose

        /// <summary>
        /// Bundles the model, server and filter settings into one object that is handed to DoWork
        /// as the worker argument.
        /// </summary>
        protected class BackgroundWorkerArgs<T>
        {
            public T Model { get; set; }
            public Server Server { get; set; }
            public string Filter { get; set; }
            public string UrlFilter { get; set; }
            public bool SkipFilter { get; set; }
            public bool IsFiltered { get; set; }
        }

        protected class BackgroundWorkerArgsWithContentClassFilter<T> : BackgroundWorkerArgs<T>
        {
            private List<string> _contentClassFilter;

            public List<string> ContentClassFilter
            {
                // Null is normalised to an empty list on read and on write.
                get { return _contentClassFilter ?? (_contentClassFilter = new List<string>()); }
                set { _contentClassFilter = value ?? new List<string>(); }
            }
        }

        public void Dispose()
        {
            Dispose(true);
            // Suppresses finalization, following the standard dispose pattern.
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // A second call returns at once.
            if (_isDisposed)
            {
                return;
            }

            if (disposing)
            {
                // The handlers are detached before the worker is disposed, so this item is no
                // longer referenced by it.
                if (_backgroundWorker != null)
                {
                    _backgroundWorker.DoWork -= BackgroundWorker_DoWork;
                    _backgroundWorker.RunWorkerCompleted -= BackgroundWorker_WorkCompleted;
                    _backgroundWorker.Dispose();
                }
            }

            _isDisposed = true;
        }

        #endregion
    }
}
