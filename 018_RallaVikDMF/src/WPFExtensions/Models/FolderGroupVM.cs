/*
 * Groups the folders and document sets of one list under a node whose child count, ID, URL and
 * path all come from its miveRenList. Children come from the local service, either synchronously
 * in Load or through the background worker. DoWork makes the same filtered or unfiltered call, and
 * the completion handler adds the nodes and refreshes the info panel. Change checks are resolved
 * through the parent ListVM, and the default view name through the local service.
 */
namespace RallaVik.DMF.WPFExtensions.Models
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Runtime.Serialization;
    using System.ServiceModel;
    using System.Threading.Tasks;
    using DMFUtilities;
    using Interfaces;
    using RallaVik.DMF.Extensibility;
    using RallaVik.DMF.ServiceProxy;
    using RallaVik.DMF.ServiceTypes.ServiceContracts;
    using RallaVik.DMF.SharePointArtifacts;
    using RallaVik.DMF.WPFExtensions.Commands;
    using RallaVik.DMF.WPFExtensions.Controls;
    using RallaVik.DMF.WPFExtensions.Events;

    public class FolderGroupVM : TreeItemVM, IFolderVMContainer
    {
        private string _defaultView = null;

        private miveRenList _list = null;

        public override bool HasChildren => this.ChildCount > 0;

        /// <summary>
        /// Read from the list's reported Children, so it can be nonzero before any child is loaded;
        /// with no list it is 0.
        /// </summary>
        public override int ChildCount
        {
            get
            {
                if (this.List != null)
                {
                    return (int)this.List.Children;
                }

                return 0;
            }
        }

        protected override bool PreCheckFilterOnLoad => true;

        public override string Name => "Folders";

        public override string WebUrl => this.List?.WebUrl ?? string.Empty;

        public override string Path => this.List?.FullPathString ?? string.Empty;

        /// <summary>
        /// Falls back to Guid.Empty when there is no list or the list's ID is empty, which
        /// DefaultView treats as a reason not to query.
        /// </summary>
        public override Guid ID
        {
            get
            {
                if (this.List != null && this.List.ID != Guid.Empty)
                {
                    return this.List.ID;
                }

                return Guid.Empty;
            }
        }

        public override TreeItemTypes BaseItemType => TreeItemTypes.MetadataNavigationFolderGroup;

        /// <summary>
        /// IgnoreDataMember keeps this out of data-contract serialization. The first nonempty value
        /// is cached. Until then, a get with a URL, a list ID and a ServerObject makes a blocking
        /// call to the local service. An empty answer is not cached, so later gets ask again.
        /// </summary>
        [IgnoreDataMember]
        public string DefaultView
        {
            get
            {
                if (!string.IsNullOrEmpty(this._defaultView))
                {
                    return this._defaultView;
                }

                if (string.IsNullOrWhiteSpace(this.WebUrl))
                {
                    return string.Empty;
                }

                if (this.ID == Guid.Empty)
                {
                    return string.Empty;
                }

                if (this.ServerObject == null)
                {
                    return string.Empty;
                }

                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { this._defaultView = proxy.GetLiteListDefaultViewName(this.WebUrl, this.ID.ToString()); });

                return this._defaultView;
            }

            set
            {
                this._defaultView = value;
                this.OnPropertyChanged("DefaultView");
            }
        }

        public miveRenList List
        {
            get
            {
                return this._list;
            }

            // Setting a list copies its URL, server URL, path and ID; ChildCount and HasChildren
            // derive from the list, so their change notices are raised even when the list is null.
            set
            {
                this._list = value;
                if (this._list != null)
                {
                    this.WebUrl = this._list.WebUrl;
                    this.WebAppUrl = UrlUtility.GetServerUrlFromUrl(this._list.WebUrl);
                    this.Path = this._list.FullPathString;
                    this.ID = this._list.ID;
                }

                this.OnPropertyChanged(nameof(this.ChildCount));
                this.OnPropertyChanged(nameof(this.HasChildren));
            }
        }

        /// <summary>
        /// Does nothing without a list, and a null service answer leaves Children untouched; each
        /// folder becomes a DocumentSetVM or FolderVM with this node as parent.
        /// </summary>
        protected override void Load(bool skipFilter)
        {
            if (this.List is null)
            {
                return;
            }

            List<miveRenFolder> folders = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                // IsFiltered selects the filtered query, which uses Filter and UrlFilter and
                // ignores skipFilter.
                folders = this.IsFiltered ? proxy.GetListFoldersFiltered(this.List, this.Filter, this.UrlFilter) : proxy.GetListFolders(this.List, skipFilter);
            });

            if (folders is null)
            {
                return;
            }

            foreach (var folder in folders)
            {
                this.Children.Add(folder.ISDocSet ? new DocumentSetVM(folder, this) : new FolderVM(folder, this));
            }
        }

        protected override void LoadWithBackgroundWorker(bool skipFilter)
        {
            if (this.List is null)
            {
                return;
            }

            // The argument bundle captures the filter state at call time, because DoWork reads
            // only from it.
            this.ExecuteBackgroundWorker(new BackgroundWorkerArgs<ImvSPList>
            {
                Server = this.ServerObject, Model = this.List, Filter = this.Filter, UrlFilter = this.UrlFilter, SkipFilter = skipFilter, IsFiltered = this.IsFiltered
            });
        }

        protected override void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            // An argument of any other type means no query runs and Result stays unset.
            if (!(e.Argument is BackgroundWorkerArgs<ImvSPList> arg))
            {
                return;
            }

            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { e.Result = arg.IsFiltered ? proxy.GetListFoldersFiltered(arg.Model, arg.Filter, arg.UrlFilter) : proxy.GetListFolders(arg.Model, arg.SkipFilter); });
        }

        protected override void BackgroundWorker_WorkCompletedError(RunWorkerCompletedEventArgs e, Exception ex, string errorMessage)
        {
            // A service FaultException only reapplies filtering to the existing children; any
            // other error also shows an unexpected-error panel with a Retry command, if a tree
            // item is attached.
            switch (ex)
            {
                case FaultException:
                    Trace.WriteError(ex.ToString());
                    this.FilterChildren();
                    break;

                default:
                    Trace.WriteError(ex.ToString());
                    this.currentTreeItem?.RaiseEvent(new InformationPanelRoutedEventArgs(InformationPanelEvents.ShowEvent, this, new InformationPanelModel(DMFLanguageCentre._UnexpectedError(), DMFLanguageCentre._GenericTimeOutNoLocation(), DMFLanguageCentre._Retry(), InfoBarCommands.Retry, this)));
                    break;
            }
        }

        protected override void LoadAsync_WorkCompletedOk(RunWorkerCompletedEventArgs e)
        {
            // Anything but a folder list leaves the children and the info panel as they are.
            if (!(e.Result is List<miveRenFolder> folders))
            {
                return;
            }

            foreach (var folder in folders)
            {
                this.Children.Add(folder.ISDocSet ? new DocumentSetVM(folder, this) : new FolderVM(folder, this));
            }

            this.UpdateInfoPanel();
        }

        /// <summary>
        /// Every URL is treated as possibly lying below this node, and URL-filtered loading falls
        /// back to the normal path-component load.
        /// </summary>
        protected override bool ContainsChildrenWithUrl(string url) => true;

        protected override async Task LoadChildrenUsingNextPathComponentWithUrlFilter(string nextPathComponent)
        {
            await this.LoadChildrenUsingNextPathComponentNormalFilter(nextPathComponent);
        }

        /// <summary>
        /// Without a Server nothing is checked; otherwise the check runs on the nearest ListVM
        /// above, if one exists.
        /// </summary>
        internal override void CheckForChanges()
        {
            if (this.Server == null)
            {
                return;
            }

            if (this.TryGetParentListVm(out var parentListVm))
            {
                parentListVm.CheckForChanges();
            }
        }

        /// <summary>
        /// Walks up through FolderGroupVM and FolderVM parents until a ListVM is found; any other
        /// parent, including null, ends the search with false and a null listVm.
        /// </summary>
        internal bool TryGetParentListVm(out ListVM listVm)
        {
            switch (this.Parent)
            {
                case ListVM listVmParent:
                    listVm = listVmParent;
                    return true;

                case FolderGroupVM folderGroupVMParent:
                    return folderGroupVMParent.TryGetParentListVm(out listVm);

                case FolderVM folderVmParent:
                    return folderVmParent.TryGetParentListVm(out listVm);

                default:
                    listVm = null;
                    return false;
            }
        }

        /// <summary>
        /// Passes the call only to direct children that are IFolderVMContainer; each of them
        /// handles the deeper levels.
        /// </summary>
        public void HandleFolderUrlChange(string fromUrl, string toUrl)
        {
            foreach (var target in this.Children)
            {
                if (target is IFolderVMContainer targetContainerVm)
                {
                    targetContainerVm.HandleFolderUrlChange(fromUrl, toUrl);
                }
            }
        }

        public FolderGroupVM()
        {
        }

        public FolderGroupVM(ListVM listVm) : base(listVm)
        {
            this.List = listVm.List;
            // A DummyVM placeholder is added only when the list reports children, so an empty list
            // starts with no child at all.
            if (listVm.List.Children > 0)
            {
                this.Children.Add(new DummyVM());
            }
        }
    }
}
