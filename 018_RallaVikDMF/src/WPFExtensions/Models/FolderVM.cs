using System;
using System.Collections.Generic;
using System.ComponentModel;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.WPFExtensions.Interfaces;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// Tree node for a folder of a library; its children are the sub-folders and document sets.
    /// </summary>
    public class FolderVM : TreeItemVM, IFolderVMContainer
    {
        private miveRenFolder _folder;
        private string _defaultView;

        public FolderVM()
        {
        }

        public FolderVM(miveRenFolder folder) : this(folder, null)
        {
        }

        /// <summary>
        /// The library comes from the parent (a library, a folder or the "Folders" group); a lite
        /// favourite passes its lite library as the parent.
        /// </summary>
        public FolderVM(miveRenFolder folder, TreeItemVM parent) : base(parent)
        {
            Folder = folder;
            Parent = parent;
            List = parent switch
            {
                ListVM listVm => listVm.List,
                FolderVM folderVm => folderVm.List,
                FolderGroupVM folderGroupVm => folderGroupVm.List,
                _ => null
            };
            if (folder != null && folder.Children > 0)
            {
                Children.Add(new DummyVM());
            }
        }

        /// <summary>A folder looked up by its web and server-relative URL through the local service.</summary>
        public FolderVM(string webUrl, string folderServerRelativeUrl)
        {
            miveRenFolder folder = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                folder = proxy.GetFolderByServerRelativeUrl(webUrl, folderServerRelativeUrl);
            });
            Folder = folder;
            WebUrl = webUrl;
        }

        public miveRenFolder Folder
        {
            get => _folder;
            set
            {
                _folder = value;
                if (_folder != null)
                {
                    Path = _folder.FullPathString;
                    ID = _folder.ID;
                    Description = _folder.Description;
                    EffectiveBasePermissions = _folder.EffectiveBasePermissions;
                    if (!string.IsNullOrEmpty(_folder.SiteUrl))
                    {
                        WebUrl = _folder.SiteUrl;
                    }
                }

                OnPropertyChanged(nameof(Folder));
                OnPropertyChanged(nameof(HasChildren));
            }
        }

        public miveRenList List { get; set; }

        public override string WebUrl
        {
            get => string.IsNullOrEmpty(List?.WebUrl) ? base.WebUrl : List.WebUrl;
            set => base.WebUrl = value;
        }

        public override string Name
        {
            get => string.IsNullOrEmpty(base.Name) ? FolderName : base.Name;
            set => base.Name = value;
        }

        public string FolderName => Folder?.DisplayText ?? string.Empty;

        public string DefaultView
        {
            get => string.IsNullOrEmpty(_defaultView) ? Folder?.DefaultView ?? string.Empty : _defaultView;
            set => _defaultView = value;
        }

        public override TreeItemTypes BaseItemType => TreeItemTypes.Folder;
        public override bool SupportsNavigation => true;
        public override bool SupportsWebNavigation => !string.IsNullOrEmpty(Path);
        public override bool SupportsDrop => true;
        public override bool HasChildren => Folder == null || Folder.Children != 0;
        public override int ChildCount => (int)(Folder?.Children ?? 0);
        protected override bool PreCheckFilterOnLoad => true;

        public override ItemFilter CreateFilter()
        {
            if (!string.IsNullOrEmpty(WebAppUrl) && DMFUtilities.ServerCollection.Current[WebAppUrl] == null)
            {
                return CreateInvalidItemFilter();
            }

            return new SPListFilter(this)
            {
                PageSize = DMFUtilities.DMFSettings.Current.FileListReturnRows.Value,
                ViewName = DefaultView
            };
        }

        protected override void Load(bool skipFilter)
        {
            AddChildren(GetSubFolders(WebUrl, Folder, Filter, IsFiltered, skipFilter));
        }

        protected override void LoadWithBackgroundWorker(bool skipFilter)
        {
            ExecuteBackgroundWorker(new BackgroundWorkerArgs<miveRenFolder>
            {
                Server = ServerObject, Model = Folder, Filter = Filter, UrlFilter = WebUrl, SkipFilter = skipFilter, IsFiltered = IsFiltered
            });
        }

        protected override void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            // UrlFilter carries the web URL here, read on the UI thread before the worker started.
            e.Result = e.Argument is BackgroundWorkerArgs<miveRenFolder> args
                ? GetSubFolders(args.UrlFilter, args.Model, args.Filter, args.IsFiltered, args.SkipFilter)
                : new List<miveRenFolder>();
        }

        protected override void LoadAsync_WorkCompletedOk(RunWorkerCompletedEventArgs e)
        {
            if (e.Result is List<miveRenFolder> folders)
            {
                AddChildren(folders);
            }
        }

        protected override void BackgroundWorker_WorkCompletedError(RunWorkerCompletedEventArgs e, Exception ex, string errorMessage)
        {
            DMFUtilities.Trace.WriteError(ex.ToString());
            FilterChildren();
        }

        private static List<miveRenFolder> GetSubFolders(string webUrl, miveRenFolder folder, string filter, bool isFiltered, bool skipFilter)
        {
            List<miveRenFolder> folders = null;
            if (folder == null)
            {
                return new List<miveRenFolder>();
            }

            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                folders = isFiltered
                    ? proxy.GetSubFoldersFiltered(webUrl, folder.ListID, folder.FullPathString, filter)
                    : proxy.GetSubFolders(webUrl, folder.ListID, folder.FullPathString, skipFilter);
            });
            return folders ?? new List<miveRenFolder>();
        }

        private void AddChildren(IEnumerable<miveRenFolder> folders)
        {
            foreach (var folder in folders)
            {
                Children.Add(folder.ISDocSet ? new DocumentSetVM(folder, this) : new FolderVM(folder, this));
            }

            UpdateInfoPanel();
        }

        /// <summary>Climbs through folders and folder groups until it reaches the library.</summary>
        internal bool TryGetParentListVm(out ListVM listVm)
        {
            switch (Parent)
            {
                case ListVM listVmParent:
                    listVm = listVmParent;
                    return true;
                case FolderGroupVM folderGroupVmParent:
                    return folderGroupVmParent.TryGetParentListVm(out listVm);
                case FolderVM folderVmParent:
                    return folderVmParent.TryGetParentListVm(out listVm);
                default:
                    listVm = null;
                    return false;
            }
        }

        /// <summary>Rewrites this folder's URL (and its children's) when a folder above it or itself was renamed.</summary>
        public void HandleFolderUrlChange(string fromUrl, string toUrl)
        {
            if (Folder != null && !string.IsNullOrEmpty(fromUrl) && Path.StartsWith(fromUrl, StringComparison.OrdinalIgnoreCase))
            {
                Folder.FullPathString = toUrl + Path.Substring(fromUrl.Length);
                Path = Folder.FullPathString;
                if (Path.Equals(toUrl, StringComparison.OrdinalIgnoreCase))
                {
                    Folder.DisplayText = toUrl.Substring(toUrl.TrimEnd('/').LastIndexOf('/') + 1);
                    base.Name = Folder.DisplayText;
                }
            }

            foreach (var child in Children)
            {
                (child as IFolderVMContainer)?.HandleFolderUrlChange(fromUrl, toUrl);
            }
        }

        public override object Clone()
        {
            var clone = new FolderVM(Folder, this);
            this.ReflectionCopyProperties(clone);
            return clone;
        }
    }
}
