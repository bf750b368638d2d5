using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.Serialization;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// Tree node for one library. Its children are the library's folders and document sets, or,
    /// with metadata navigation, the "Folders" group followed by the navigation term sets.
    /// </summary>
    public class ListVM : TreeItemVM
    {
        private miveRenList _list;
        private string _defaultView;

        public ListVM()
        {
        }

        public ListVM(miveRenList list) : this(list, null)
        {
        }

        public ListVM(miveRenList list, TreeItemVM parent) : base(parent)
        {
            List = list;
            Parent = parent;
            if (list != null && list.Children > 0)
            {
                Children.Add(new DummyVM());
            }
        }

        public miveRenList List
        {
            get => _list;
            set
            {
                _list = value;
                if (_list != null)
                {
                    WebUrl = _list.WebUrl;
                    Path = _list.FullPathString;
                    ID = _list.ID;
                    Description = _list.Description;
                    EffectiveBasePermissions = _list.EffectiveBasePermissions;
                }

                OnPropertyChanged(nameof(List));
                OnPropertyChanged(nameof(HasChildren));
            }
        }

        public override string Name
        {
            get => string.IsNullOrEmpty(base.Name) ? List?.DisplayText ?? string.Empty : base.Name;
            set => base.Name = value;
        }

        [IgnoreDataMember]
        public string ListName => List?.DisplayText ?? Name;

        public string DefaultView
        {
            get => string.IsNullOrEmpty(_defaultView) ? List?.DefaultViewTitle ?? string.Empty : _defaultView;
            set => _defaultView = value;
        }

        public override TreeItemTypes BaseItemType => TreeItemTypes.Library;
        public override bool SupportsNavigation => true;
        public override bool SupportsWebNavigation => !string.IsNullOrEmpty(Path);
        public override bool SupportsDrop => true;
        public override bool HasChildren => List == null || List.Children != 0;
        public override int ChildCount => (int)(List?.Children ?? 0);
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
            AddChildren(GetChildren(List, Filter, UrlFilter, IsFiltered, skipFilter));
        }

        protected override void LoadWithBackgroundWorker(bool skipFilter)
        {
            ExecuteBackgroundWorker(new BackgroundWorkerArgs<miveRenList>
            {
                Server = ServerObject, Model = List, Filter = Filter, UrlFilter = UrlFilter, SkipFilter = skipFilter, IsFiltered = IsFiltered
            });
        }

        protected override void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            e.Result = e.Argument is BackgroundWorkerArgs<miveRenList> args
                ? GetChildren(args.Model, args.Filter, args.UrlFilter, args.IsFiltered, args.SkipFilter)
                : new List<object>();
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

        /// <summary>
        /// Folders (or, with metadata navigation, the term sets) of the library from the local
        /// service; null list gives nothing.
        /// </summary>
        private static List<object> GetChildren(miveRenList list, string filter, string urlFilter, bool isFiltered, bool skipFilter)
        {
            var children = new List<object>();
            if (list == null)
            {
                return children;
            }

            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                if (list.HasMetadataNavigation)
                {
                    var fields = proxy.GetMetadataNavigationFields(list);
                    children.AddRange(fields?.TermSets ?? new List<miveRenTermSet>());
                    children.AddRange(fields?.Choices ?? new List<miveRenChoice>());
                    if (fields?.ContentTypes?.Any() == true)
                    {
                        children.Add(fields.ContentTypes);
                    }
                    return;
                }

                children.AddRange(isFiltered
                    ? proxy.GetListFoldersFiltered(list, filter, urlFilter)
                    : proxy.GetListFolders(list, skipFilter));
            });
            return children;
        }

        private void AddChildren(IEnumerable<object> children)
        {
            if (List != null && List.HasMetadataNavigation && !List.HideFoldersNode)
            {
                Children.Add(new FolderGroupVM(this));
            }

            foreach (var child in children)
            {
                switch (child)
                {
                    case miveRenFolder folder:
                        Children.Add(folder.ISDocSet ? new DocumentSetVM(folder, this) : new FolderVM(folder, this));
                        break;
                    case miveRenTermSet termSet:
                        Children.Add(new TermSetVM(termSet, this));
                        break;
                    case miveRenChoice choice:
                        Children.Add(new ChoiceGroupVM(choice, this));
                        break;
                    case List<RallaVik.SharePoint.Types.miveRenContentType> contentTypes:
                        Children.Add(new ContentTypeGroupVM(contentTypes, this));
                        break;
                }
            }

            UpdateInfoPanel();
        }

        internal override void CheckForChanges()
        {
            try
            {
                if (Server == null || List == null || (!IsExpanded && HasDummyChild))
                {
                    return;
                }

                bool hasChanges = false;
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                {
                    hasChanges = proxy.ListHasFolderChanges(WebUrl, List.SiteID, List.WebID, List.ID, List.ChangeToken);
                });
                SetCheckForChangesResults(hasChanges);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        /// <summary>
        /// Inserts the restricted folder below this library (when the location is a folder) and
        /// returns it with the inserted path.
        /// </summary>
        internal override (TreeItemVM restrictedLocationParentDisplayItem, IList<TreeItemVM> restrictedLocationPath)
            CreateRestrictedLocationVm(RestrictedLocationInfo locationInfo)
        {
            if (!locationInfo.IsFolder)
            {
                return (this, new List<TreeItemVM>());
            }

            if (!TryFindItemByPath(locationInfo.FolderUrl, out FolderVM folderVm))
            {
                miveRenFolder folder = null;
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                {
                    folder = proxy.GetLiteFolderFromLiteList(List as miveRenLiteList ?? proxy.GetLiteListByPath(Path), locationInfo.FolderUrl);
                });
                if (folder == null)
                {
                    return (null, new List<TreeItemVM>());
                }

                folderVm = folder.ISDocSet ? new DocumentSetVM(folder, this) : new FolderVM(folder, this);
                if (HasDummyChild)
                {
                    Children.Clear();
                }
                InsertChildByAlphabeticalOrder(folderVm);
                UrlFilter = folderVm.Path;
            }

            IsExpanded = true;
            return (folderVm, new List<TreeItemVM> { folderVm });
        }

        public override object Clone()
        {
            var clone = new ListVM(List, this);
            this.ReflectionCopyProperties(clone);
            return clone;
        }

        /// <summary>
        /// A lightweight library from its URL with a placeholder child, so its contents load on
        /// expansion. If the service returns no list, List is null.
        /// </summary>
        public static ListVM CreateLiteListFromPath(string url)
        {
            miveRenLiteList list = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                list = proxy.GetLiteListByPath(url);
            });

            var listVm = new ListVM(list);
            if (!listVm.HasDummyChild)
            {
                listVm.Children.Add(new DummyVM());
            }
            return listVm;
        }
    }
}
