using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Models;
using Trace = DMFUtilities.Trace;
using Application = System.Windows.Forms.Application;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// The core of the local service: the one instance every endpoint shares, its callback subscribers, and the user's
    /// recents, favourites, quick access toolbar and last search, cached in LocalServiceCache and kept in files of the
    /// store folder; servers and user options through the registry (ServersRegistry, UserOptions).
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, IncludeExceptionDetailInFaults = true,
        UseSynchronizationContext = false, ConcurrencyMode = ConcurrencyMode.Multiple,
        Namespace = "http://rallavik.com.au/localservices")]
    [CallbackBehavior(ConcurrencyMode = ConcurrencyMode.Multiple, UseSynchronizationContext = false)]
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
        public static LocalDMFService Current { get; } = new LocalDMFService();

        internal static readonly ConcurrentDictionary<IMessageCallbacks, object> LocalServiceCallbackSubscribers = new ConcurrentDictionary<IMessageCallbacks, object>();
        internal static readonly ConcurrentDictionary<IRegistryCallbacks, object> RegistryCallbackSubscribers = new ConcurrentDictionary<IRegistryCallbacks, object>();

        internal static readonly SemaphoreSlim s_cacheSemaphore = new SemaphoreSlim(1, 1);
        internal static readonly SemaphoreSlim s_recentsCacheSemaphore = new SemaphoreSlim(1, 1);
        internal static readonly SemaphoreSlim s_favouritesCacheSemaphore = new SemaphoreSlim(1, 1);
        internal static readonly SemaphoreSlim s_recycleBinSemaphore = new SemaphoreSlim(1, 1);
        internal static readonly object s_favouritesFileLock = new object();

        private static readonly XNamespace atom = "http://www.w3.org/2005/Atom";
        private static readonly XNamespace d = "http://schemas.microsoft.com/ado/2007/08/dataservices";

        private static readonly string s_recentsFilePath = Path.Combine(DMFUtilities.WindowsUtils.StoreLocation(), "Recents.xml");
        private static readonly string s_lastSearchFilePath = Path.Combine(DMFUtilities.WindowsUtils.StoreLocation(), "LastSearch.xml");
        private static readonly string s_qatFilePath = Path.Combine(DMFUtilities.WindowsUtils.StoreLocation(), "Qat.xml");

        private UserOptions _userOptions;

        /// <summary>Raised after the server list has been saved or reloaded.</summary>
        public event EventHandler ServersUpdated;

        internal bool CachingEnabled => true;

        private FavouriteRootVM favData => GetFavourites();

        private LocalDMFService()
        {
        }

        internal static void ProcessCallbacks<T>(ConcurrentDictionary<T, object> callbacks, Action<T> action) =>
            DMFServiceAsync.ProcessCallbacks(callbacks, action);

        internal T cache<T>() where T : new() => LocalServiceCache.Default.AddOrGetExisting(typeof(T).FullName, () => new T());

        #region Subscriptions and readiness

        public bool Subscribe()
        {
            LocalServiceCallbackSubscribers.TryAdd(OperationContext.Current.GetCallbackChannel<IMessageCallbacks>(), null);
            return true;
        }

        public bool Unsubscribe() => LocalServiceCallbackSubscribers.TryRemove(OperationContext.Current.GetCallbackChannel<IMessageCallbacks>(), out _);

        public bool RegistrySubscribe()
        {
            RegistryCallbackSubscribers.TryAdd(OperationContext.Current.GetCallbackChannel<IRegistryCallbacks>(), null);
            return true;
        }

        public bool RegistryUnsubscribe() => RegistryCallbackSubscribers.TryRemove(OperationContext.Current.GetCallbackChannel<IRegistryCallbacks>(), out _);

        public void NotifyServiceReady() => ProcessCallbacks(LocalServiceCallbackSubscribers, c => c.PublishServiceReady());

        public string ThrowException() => throw new FaultException("Exception requested by the client.");

        public void GetUpdates(IDMFItemsCollection filestocheck)
        {
        }

        public void ShowNotification(string message) => ToastNotification.Show(Application.ProductName, message);

        #endregion

        #region Servers and user options

        public List<Server> GetServers() => LocalServiceTray.GetServers();

        public void PublishLatestServers()
        {
            ServersUpdated?.Invoke(this, EventArgs.Empty);
            ProcessCallbacks(RegistryCallbackSubscribers, c => c.ServersUpdated());
        }

        public Task SaveServersAsync(List<Server> servers)
        {
            ServersRegistry.save(servers);
            LocalServiceTray.ReloadServers();
            PublishLatestServers();
            return Task.CompletedTask;
        }

        public UserOptions GetUserOptions() => _userOptions ?? (_userOptions = new UserOptions(DMFUtilities.WindowsUtils.StoreLocation()));

        public void SaveUserOptions(UserOptions options)
        {
            options.Update();
            _userOptions = options;
            ProcessCallbacks(RegistryCallbackSubscribers, c => c.UserOptionsChanged(options));
        }

        public UserOptions ImportUserOptions(string path)
        {
            var options = new UserOptions(path);
            SaveUserOptions(options);
            return options;
        }

        public void ReloadUserOptions()
        {
            GetUserOptions().Reload();
            ProcessCallbacks(RegistryCallbackSubscribers, c => c.UserOptionsChanged(_userOptions));
        }

        /// <summary>The search site tree definition of a server, in its registry key (CustomSearchSiteTreeDefinition).</summary>
        public void SetSearchSiteTreeConfig(string serverPath, string configdata)
        {
            var server = ServiceUtils.GetServerFromUrl(serverPath);
            if (server == null)
                return;
            using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(DMFUtilities.RegistryLocations.softwareRoot + @"\Servers\" + server.Title))
                key.SetValue("CustomSearchSiteTreeDefinition", configdata ?? string.Empty);
        }

        public string GetSearchSiteTreeConfig(string serverPath)
        {
            var server = ServiceUtils.GetServerFromUrl(serverPath);
            if (server == null)
                return null;
            using (var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(DMFUtilities.RegistryLocations.softwareRoot + @"\Servers\" + server.Title))
                return key?.GetValue("CustomSearchSiteTreeDefinition") as string;
        }


        #endregion

        #region Recents

        public RecentRootVM GetRecents()
        {
            if (LocalServiceCache.Default.TryGetValue("Recents", out RecentRootVM recents) && recents != null)
                return recents;

            recents = LoadFile<RecentRootVM>(s_recentsFilePath) ?? RecentRootVM.CreateNew();
            return LocalServiceCache.Default.Set("Recents", recents);
        }

        public RecentFilesVM GetRecentFilesFromCache() => GetRecents().GetRecentFilesVM();

        public void SaveRecentTree(RecentRootVM recentRootVm) => SaveRecents(recentRootVm, true, true);

        internal static void SaveRecents(RecentRootVM recents) => SaveRecents(recents, true, true);

        internal static void SaveRecents(RecentRootVM recents, bool saveToMemoryCache, bool saveToFile)
        {
            recents.LastAccessed = DateTime.Now;
            if (saveToMemoryCache)
                LocalServiceCache.Default.Set("Recents", recents);
            if (saveToFile)
                Current.PersistRecents();
        }

        public void AddRecentFile(RecentFileItem recentFile)
        {
            var state = new AddRecentFileState { recentFile = recentFile, service = this };
            ThreadPool.QueueUserWorkItem(state.AddRecentFile);
        }

        public void UpdateRecentFiles(List<FileListItem> recentFiles) =>
            _ = new AddRecentFilesState { service = this, recentFiles = recentFiles }.AddRecentFilesAsync();

        public void OnPublishRecentFiles(List<FileListItem> recentfiles) => UpdateRecentFiles(recentfiles);

        public void RecentFileRenamed(SPFileItem actualItem) => UpdateRecentFiles(new List<FileListItem> { actualItem });

        public void DeleteRecentFile(RecentFileItem recentFile) => DeleteRecentFiles(new List<FileListItem> { recentFile });

        public void DeleteRecentFiles(List<FileListItem> recentFiles)
        {
            var recents = GetRecents();
            var recentFilesVm = recents.GetRecentFilesVM();
            foreach (var item in recentFiles)
            {
                var existing = recentFilesVm.RecentFiles.FirstOrDefault(r => string.Equals(r.FullFilePath, item.FullFilePath, StringComparison.OrdinalIgnoreCase));
                if (existing == null)
                    continue;
                recentFilesVm.RecentFiles.Remove(existing);
                ProcessCallbacks(LocalServiceCallbackSubscribers, c =>
                {
                    c.PublishDeleteRecentFile(existing);
                    c.PublishDeleteRecentFileTaskbar(existing);
                });
            }
            SaveRecents(recents, true, true);
        }

        /// <summary>Filter 0 clears recent files and locations, 1 recent files, 2 recent locations (one when given).</summary>
        public async Task DeleteRecentFilesAndLocationsAsync(int filter, TreeItemVM recentLocation = null)
        {
            await s_recentsCacheSemaphore.WaitAsync();
            try
            {
                var recents = GetRecents();
                if (filter == 0 || filter == 1)
                    DeleteRecentFiles(recents.GetRecentFilesVM().RecentFiles.Cast<FileListItem>().ToList());
                if (recentLocation != null)
                    DeleteRecentLocation(recentLocation);
                else if (filter == 0 || filter == 2)
                    DeleteRecentLocations(recents, recents.GetRecentLocationsVM().RecentLocations.ToList());
                SaveRecents(recents, true, true);
            }
            finally
            {
                s_recentsCacheSemaphore.Release();
            }
        }

        public bool SyncMaximumRecentFilesCount()
        {
            var recents = GetRecents();
            var files = recents.GetRecentFilesVM().RecentFiles;
            var max = DMFUtilities.DMFSettings.Current.MaximumRecentFiles.Value;
            if (files.Count <= max)
                return false;
            DeleteRecentFiles(files.Skip(max).Cast<FileListItem>().ToList());
            return true;
        }

        public SearchVM GetLastSearch()
        {
            if (LocalServiceCache.Default.TryGetValue("LastSearch", out SearchVM search) && search != null)
                return search;
            search = LoadFile<SearchVM>(s_lastSearchFilePath);
            return search == null ? null : LocalServiceCache.Default.Set("LastSearch", search);
        }

        internal void PersistRecents() => SaveFile(s_recentsFilePath, LocalServiceCache.Default.Get<RecentRootVM>("Recents"));

        internal void PersistLastSearch() => SaveFile(s_lastSearchFilePath, LocalServiceCache.Default.Get<SearchVM>("LastSearch"));

        #endregion

        #region Favourites and quick access toolbar

        public FavouriteRootVM GetFavorites(bool forceRefresh = false)
        {
            if (forceRefresh)
                LocalServiceApplication.Current.TrayApp?.LoadSynchronizedFavoritesCacheAsync().Wait();
            return GetFavourites();
        }

        internal FavouriteRootVM GetFavourites()
        {
            if (LocalServiceCache.Default.TryGetValue(LocalServiceCache.SyncedFavorites, out FavouriteRootVM favourites) && favourites != null)
                return favourites;
            if (LocalServiceCache.Default.TryGetValue("Favourites", out favourites) && favourites != null)
                return favourites;
            // None cached (e.g. after the user data was invalidated): read the synchronized favourites again, as at start.
            LocalServiceApplication.Current.TrayApp?.LoadSynchronizedFavoritesCacheAsync().Wait();
            return LocalServiceCache.Default.TryGetValue(LocalServiceCache.SyncedFavorites, out favourites) && favourites != null ? favourites : new FavouriteRootVM();
        }

        public void OnPublishFavouriteUpdates() => ProcessCallbacks(LocalServiceCallbackSubscribers, c => c.PublishFavoriteUpdates());

        internal DateTime GetFavLastAccessed(SPFileItem item)
        {
            var favourite = Descendants(GetFavourites())
                .FirstOrDefault(f => string.Equals(f.Path, item.FullFilePath, StringComparison.OrdinalIgnoreCase));
            return favourite?.LastAccessed ?? DateTime.Now;
        }

        private static IEnumerable<TreeItemVM> Descendants(TreeItemVM item)
        {
            foreach (var child in item.Children ?? Enumerable.Empty<TreeItemVM>())
            {
                yield return child;
                foreach (var descendant in Descendants(child))
                    yield return descendant;
            }
        }

        internal void PersistCachedFavoritesToFile()
        {
            if (!LocalServiceCache.Default.TryGetValue(LocalServiceCache.SyncedFavorites, out FavouriteRootVM favourites) || favourites == null)
                return;
            lock (s_favouritesFileLock)
                SaveFile(LocalServiceTray.SyncedFavoritesXmlFilePath, favourites);
        }

        public string GetQat()
        {
            if (LocalServiceCache.Default.TryGetValue("Qat", out string state))
                return state;
            state = File.Exists(s_qatFilePath) ? File.ReadAllText(s_qatFilePath) : string.Empty;
            return LocalServiceCache.Default.Set("Qat", state);
        }

        internal void PersistQAT()
        {
            if (LocalServiceCache.Default.TryGetValue("Qat", out string state) && !string.IsNullOrEmpty(state))
                File.WriteAllText(s_qatFilePath, state);
            else if (File.Exists(s_qatFilePath))
                File.Delete(s_qatFilePath);
        }

        #endregion

        /// <summary>The other half of the recent-files refresh state (RallaVik.DMF.LocalService.cs): the service and the tree refreshed.</summary>
        private sealed partial class RecentFilesRefreshState
        {
            public LocalDMFService cno;
            public RecentRootVM recentRootVm;
        }

        #region Files

        internal static T LoadFile<T>(string path) where T : class
        {
            try
            {
                return File.Exists(path) ? (T)DMFUtilities.Serializer.DataContractDeSerialize(File.ReadAllText(path), typeof(T)) : null;
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Could not read {path}: {ex}");
                return null;
            }
        }

        internal static void SaveFile(string path, TreeItemBase item)
        {
            if (item == null)
                return;
            try
            {
                File.WriteAllText(path, item.SerializeForDiskSave());
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Could not write {path}: {ex}");
            }
        }

        #endregion
    }
}
