using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Models;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Loading state of a FileData. Setting FilesLoaded raises DataLoadedEvent("Complete"), IsBusy raises
    /// StatusChangedEvent and a load exception raises LoadErrorEvent.
    /// </summary>
    public class FileDataStatus
    {
        private bool _isBusy;
        private bool _filesLoaded;
        private Exception _loadException;

        public event DataLoaded DataLoadedEvent;
        public event Action<bool> StatusChangedEvent;
        public event Action<Exception> LoadErrorEvent;

        public bool SchemaLoaded { get; set; }

        public bool IsBusy
        {
            get => _isBusy;
            set { _isBusy = value; StatusChangedEvent?.Invoke(value); }
        }

        public bool FilesLoaded
        {
            get => _filesLoaded;
            set
            {
                _filesLoaded = value;
                if (value) DataLoadedEvent?.Invoke("Complete", null);
            }
        }

        public Exception LoadException
        {
            get => _loadException;
            set
            {
                _loadException = value;
                if (value != null) LoadErrorEvent?.Invoke(value);
            }
        }
    }

    /// <summary>
    /// The paging markers of the pages before the current one (MovePrevious pops them).
    /// </summary>
    public class PageInfoStack
    {
        private readonly Stack<string> _pages = new Stack<string>();

        /// <summary>
        /// The page being left was the last one (it had no next-page marker).
        /// </summary>
        public bool LastPageReached { get; private set; }

        public int Count => _pages.Count;

        public void Push(string pageInfo, bool isLastPage)
        {
            _pages.Push(pageInfo);
            LastPageReached = isLastPage;
        }

        public string Pop()
        {
            LastPageReached = false;
            return _pages.Pop();
        }
    }

    /// <summary>
    /// The data behind the file list: the current filter, the loaded items and their loading state. Subclasses load
    /// one kind of location (library, recent, recycle bin, shared, search) from the local service.
    /// </summary>
    public abstract class FileData : IDisposable, INotifyPropertyChanged
    {
        protected bool _disposed;
        protected PageInfoStack pageInfoStack = new PageInfoStack();
        private string _itemCount;

        public virtual event DataLoaded DataLoadedEvent;
        public virtual event LocationHasChanges LocationHasChangesEvent;
        public virtual event CollectionChanged CollectionChangedEvent;
        public virtual event ParentCollectionChanged ParentCollectionChangedEvent;
        public event PropertyChangedEventHandler PropertyChanged;

        protected FileData()
        {
            Status.DataLoadedEvent += (message, data) => DataLoadedEvent?.Invoke(message, data);
        }

        public FileDataStatus Status { get; } = new FileDataStatus();
        public ItemFilter CurrentItemFilter { get; set; }
        public IDMFItemsCollection Items { get; set; } = new DMFItemsCollection();

        /// <summary>
        /// The count text shown under the list (or a message such as "no results").
        /// </summary>
        public string ItemCount
        {
            get => _itemCount;
            set { _itemCount = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ItemCount))); }
        }

        public virtual System.Collections.ObjectModel.ObservableCollection<ServiceTypes.ViewInfo> AvailableViews => null;
        public virtual bool SupportsPaging => false;

        /// <summary>
        /// Loads the items of CurrentItemFilter (from the service's cache where it has them).
        /// </summary>
        public abstract void RefreshFiles();

        public virtual void RefreshFiles(FileOperation operation) => RefreshFiles();

        public virtual void RefreshFiles(ItemFilter filter)
        {
            CurrentItemFilter = filter;
            pageInfoStack = new PageInfoStack();
            RefreshFiles();
        }

        /// <summary>
        /// Shows the given items (e.g. sorted on the client) without loading.
        /// </summary>
        public virtual void RefreshFiles(List<FileListItem> files)
        {
            Items.ItemsCollection.Clear();
            files.ForEach(Items.ItemsCollection.Add);
            Status.FilesLoaded = true;
        }

        public virtual void RefreshFilesWithoutCache() => RefreshFiles(FileOperation.RefreshWithoutCache);

        /// <summary>
        /// Reloads the given items from SharePoint (e.g. after a check-out); items that are gone are flagged.
        /// updateMoreCount also updates the count text.
        /// </summary>
        public virtual void RefreshFilesWithoutCache(List<FileListItem> items, bool updateMoreCount)
        {
            Status.IsBusy = true;
            Task.Run(() =>
            {
                try
                {
                    foreach (var file in items.Select(i => i.GetActualItem()).OfType<SPFileItem>())
                        file.Refresh();
                    if (updateMoreCount) ItemCount = Items.ItemsCollection.Count.ToString();
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Refreshing items failed. {ex}");
                    Status.LoadException = ex;
                }
                finally
                {
                    Status.IsBusy = false;
                }

                Status.FilesLoaded = true;
            });
        }

        /// <summary>
        /// Loads the items of the group groupBy.SelectedGroupByItem; only library data is grouped.
        /// </summary>
        public virtual void RefreshFilesByGroupByName(GroupBy groupBy, FileOperation operation) => RefreshFiles(operation);

        public virtual void MoveNext()
        {
        }

        public virtual void MovePrevious()
        {
        }

        public virtual bool CanMoveNext() => false;
        public virtual bool CanMovePrevious() => false;

        /// <summary>
        /// Lets the data show or hide the information panel for its location; most data leave it as it is.
        /// </summary>
        internal virtual void UpdateInfoPanelState(IInputElement element)
        {
        }

        /// <summary>
        /// Runs fetch on a worker thread and publishes its items: IsBusy while it runs, then FilesLoaded ("Complete"),
        /// or LoadException on failure.
        /// </summary>
        protected void Load(Func<IDMFItemsCollection> fetch)
        {
            Status.IsBusy = true;
            Status.FilesLoaded = false;
            Task.Run(() =>
            {
                try
                {
                    Items = fetch() ?? new DMFItemsCollection();
                    ItemCount = Items.ItemsCollection?.Count.ToString() ?? "0";
                    Status.SchemaLoaded = true;
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Loading the files of {CurrentItemFilter?.GetType().Name} failed. {ex}");
                    Status.LoadException = ex;
                }
                finally
                {
                    Status.IsBusy = false;
                }

                Status.FilesLoaded = true;
            });
        }

        protected static TResult CallService<TResult>(Func<ServiceTypes.ServiceContracts.ILocalDMFServiceNoCallBack, TResult> call)
        {
            TResult result = default;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => result = call(proxy));
            return result;
        }

        protected void RaiseLocationHasChanges() => LocationHasChangesEvent?.Invoke();

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            _disposed = true;
        }
    }

    /// <summary>
    /// A library, folder or other list location (SPListFilter); a NullFilter shows nothing or its error.
    /// </summary>
    public class SharePointFileListData : FileData
    {
        private System.Collections.ObjectModel.ObservableCollection<ServiceTypes.ViewInfo> _availableViews;
        private int _groupByPage = 1;

        public SharePointFileListData(ItemFilter filter)
        {
            CurrentItemFilter = filter;
            LocalServiceEvents.Current.LiteItemsUpdated += OnItemsUpdated;
        }

        private SPListFilter Filter => CurrentItemFilter as SPListFilter;

        public override System.Collections.ObjectModel.ObservableCollection<ServiceTypes.ViewInfo> AvailableViews => _availableViews;
        public override bool SupportsPaging => true;

        /// <summary>
        /// Lists and folders can show their items flat (without folders).
        /// </summary>
        public bool SupportsFlatViewToggle => Filter?.TreeModel is ListVM || Filter?.TreeModel is FolderVM;

        public bool SupportsKeyFilters => (Items?.List as miveRenList)?.HasKeyFilters == true;

        public override void RefreshFiles() => RefreshFiles(FileOperation.RefreshOnly);

        public override void RefreshFiles(FileOperation operation)
        {
            var filter = Filter;
            if (filter == null)
            {
                var error = (CurrentItemFilter as NullFilter)?.ErrorMessage;
                Load(() => string.IsNullOrEmpty(error) ? new DMFItemsCollection() : throw new InvalidOperationException(error));
                return;
            }

            var useCache = operation != FileOperation.RefreshWithoutCache && operation != FileOperation.RefreshByGroupByWithoutCache;
            Load(() =>
            {
                var items = CallService(proxy => proxy.GetLiteListItems(filter, useCache));
                var views = CallService(proxy => proxy.GetListViews(filter.WebUrl, filter.ListUrl ?? filter.LocationUriString, useCache));
                _availableViews = views == null ? null : new System.Collections.ObjectModel.ObservableCollection<ServiceTypes.ViewInfo>(views);
                return items;
            });
        }

        public override void RefreshFilesByGroupByName(GroupBy groupBy, FileOperation operation)
        {
            var filter = Filter;
            if (filter == null || groupBy?.SelectedGroupByItem == null)
            {
                RefreshFiles(operation);
                return;
            }

            _groupByPage = operation == FileOperation.GroupByMoveNext ? _groupByPage + 1
                : operation == FileOperation.GroupByMovePrevious ? Math.Max(1, _groupByPage - 1)
                : 1;
            var existing = Items;
            var useCache = operation != FileOperation.RefreshByGroupByWithoutCache;
            var page = _groupByPage;
            Load(() => CallService(proxy => proxy.GetLiteListItemsByGroupByName(existing, filter, groupBy.SelectedGroupByItem, page,
                operation == FileOperation.GroupByMovePrevious, useCache)));
        }

        public override void MoveNext()
        {
            if (!Status.FilesLoaded || Filter == null) return;
            pageInfoStack.Push(Filter.PageInfo, string.IsNullOrEmpty(Items.nextPageInfo));
            Filter.PageInfo = Items.nextPageInfo;
            RefreshFiles(FileOperation.MoveNext);
        }

        public override void MovePrevious()
        {
            if (!Status.FilesLoaded || Filter == null) return;
            Filter.PageInfo = pageInfoStack.Count > 0 ? pageInfoStack.Pop() : string.Empty;
            RefreshFiles(FileOperation.MovePrevious);
        }

        public override bool CanMoveNext() => !string.IsNullOrEmpty(Items?.nextPageInfo);
        public override bool CanMovePrevious() => pageInfoStack.Count > 0;

        /// <summary>
        /// With sticky views on, the list remembers the chosen view for the next visit.
        /// </summary>
        public void UpdateStickyView(ServiceTypes.ViewInfo view)
        {
            if (DMFSettings.Current.EnableStickyViews.Value && Filter?.TreeModel is ListVM list && view != null)
                list.DefaultView = view.Title;
        }

        private void OnItemsUpdated(object sender, IDMFItemsCollection items, string filterHash, List<string> changedIds, ItemFilter filter)
        {
            if (filter is SPListFilter changed && Filter != null && changed.ListId == Filter.ListId
                && string.Equals(changed.LocationUriString, Filter.LocationUriString, StringComparison.OrdinalIgnoreCase))
                RaiseLocationHasChanges();
        }

        protected override void Dispose(bool disposing)
        {
            if (!_disposed && disposing) LocalServiceEvents.Current.LiteItemsUpdated -= OnItemsUpdated;
            base.Dispose(disposing);
        }
    }

    /// <summary>
    /// The recent files (from the service's cache).
    /// </summary>
    public class RecentFilesData : FileData
    {
        public RecentFilesData(RecentFilesItemFilter filter)
        {
            CurrentItemFilter = filter;
        }

        public override void RefreshFiles() => Load(() =>
        {
            var recent = CallService(proxy => proxy.GetRecentFilesFromCache());
            var items = new DMFItemsCollection();
            foreach (var file in recent?.RecentFiles ?? Enumerable.Empty<RecentFileItem>())
                items.ItemsCollection.Add(file);
            return items;
        });
    }

    /// <summary>
    /// The recycle bin of a site.
    /// </summary>
    public class RecycledFilesData : FileData
    {
        public RecycledFilesData(RecycledItemFilter filter)
        {
            CurrentItemFilter = filter;
        }

        public override void RefreshFiles() => Load(() => CallService(proxy => proxy.GetRecycleBinItems((RecycledItemFilter)CurrentItemFilter)));
    }

    /// <summary>
    /// The files shared with the user on all Microsoft 365 servers.
    /// </summary>
    public class SharedFilesData : FileData
    {
        public SharedFilesData(SharedItemFilter filter)
        {
            CurrentItemFilter = filter;
        }

        public override void RefreshFiles() => Load(() =>
        {
            var items = new DMFItemsCollection();
            var groups = CallService(proxy => proxy.GetItemsSharedWithMeFromAll365Servers(true)) ?? new List<TreeItemVM>();
            foreach (var file in groups.OfType<SharedFilesVM>().SelectMany(g => g.SharedFiles))
                items.ItemsCollection.Add(file);
            return items;
        });
    }
}
