/*
 * Receives the local service's duplex callbacks and republishes each one as a .NET event, so
 * client code subscribes to events instead of implementing the callback contract. The one
 * instance, Current, comes from the private constructor, which gives the base class the same
 * PipeDMFCache address the no-callback proxy uses, plus a CheckReady delegate and a Subscribe
 * delegate. Each explicit IMessageCallbacks member passes its arguments on unchanged to one event,
 * except the favourites and search-updated callbacks, which reshape theirs.
 */
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Models;
using System;
using System.Collections.Generic;
using System.ServiceModel;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// ConcurrencyMode.Multiple lets WCF deliver several callbacks at once on different threads,
    /// and UseSynchronizationContext = false keeps it from marshalling them to the UI thread, so
    /// handlers that touch WPF objects must dispatch to it themselves and may run in parallel.
    /// </summary>
    [CallbackBehavior(ConcurrencyMode = ConcurrencyMode.Multiple, UseSynchronizationContext = false)]
    public class LocalServiceEvents : ServiceEventsBase<ILocalDMFService>, IMessageCallbacks
    {
        /// <summary>
        /// Created during type initialisation, and the constructor is private, so every subscriber
        /// attaches to this same object.
        /// </summary>
        public static LocalServiceEvents Current { get; } = new LocalServiceEvents();

        /// <summary>
        /// Shared by ItemsUpdated, LiteItemsUpdated and RecycleBinItemsUpdated, which differ only
        /// in which callback raises them; filterHash, changedIds and filter arrive exactly as the
        /// service sent them.
        /// </summary>
        public delegate void ItemsUpdatedHandler(object sender, IDMFItemsCollection items, string filterHash, List<string> changedIds, ItemFilter filter);
        public delegate void QatUpdatedHandler(object sender, string state, Guid instanceId);
        public delegate void RecentSearchAddedHandler(object sender, SearchVM newRecentSearchVM, DateTime lastAccessed);
        public delegate void TaskbarRecentFileAddedHandler(object sender, RecentFileItem newRecentFile, int index);

        /// <summary>
        /// AuthPrompting carries the IntPtr that the service passes to AuthPrompt; AuthPrompted is
        /// raised from AuthPromptComplete with no data.
        /// </summary>
        public event EventHandler<IntPtr> AuthPrompting;
        public event EventHandler AuthPrompted;
        public event EventHandler<RemoteCommand> CommandExecuted;
        public event EventHandler<RecentFileItem> RecentFileDeleted;
        public event EventHandler<RecentFileItem> TaskbarRecentFileDeleted;
        public event EventHandler<TreeItemVM> RecentLocationDeleted;
        public event EventHandler<SearchVM> RecentSearchDeleted;
        public event EventHandler FavoritesUpdated;
        public event EventHandler<RallaVikLicence> LicenceChanged;
        public event EventHandler<List<RecentFileItem>> RecentFilesAdded;
        public event TaskbarRecentFileAddedHandler TaskbarRecentFileAdded;
        public event EventHandler<TreeItemVM> RecentLocationAdded;
        public event RecentSearchAddedHandler RecentSearchAdded;
        public event QatUpdatedHandler QatUpdated;
        public event EventHandler ServiceReady;
        public event ItemsUpdatedHandler ItemsUpdated;
        public event ItemsUpdatedHandler LiteItemsUpdated;
        public event ItemsUpdatedHandler RecycleBinItemsUpdated;
        public event EventHandler<string> ConfigurationDataUpdated;

        /// <summary>
        /// Passes the base class the PipeDMFCache endpoint, a CheckReady delegate and a Subscribe
        /// delegate, each taking the ILocalDMFService proxy.
        /// </summary>
        private LocalServiceEvents() : base(
            LocalServiceChannel.GetAddress("PipeDMFCache"),
            proxy => proxy.CheckReady(),
            proxy => proxy.Subscribe())
        {
        }

        void IMessageCallbacks.AuthPrompt(IntPtr promptHandle)
        {
            // The ?. operator reads the delegate field once, so a handler removed on another
            // thread between the check and the call cannot cause a NullReferenceException; with no
            // subscribers the callback is dropped.
            AuthPrompting?.Invoke(this, promptHandle);
        }

        void IMessageCallbacks.AuthPromptComplete()
        {
            AuthPrompted?.Invoke(this, EventArgs.Empty);
        }

        void IMessageCallbacks.ProcessExecuteCommand(RemoteCommand command)
        {
            CommandExecuted?.Invoke(this, command);
        }

        void IMessageCallbacks.PublishDeleteRecentFile(RecentFileItem recentFile)
        {
            RecentFileDeleted?.Invoke(this, recentFile);
        }

        void IMessageCallbacks.PublishDeleteRecentFileTaskbar(RecentFileItem recentFile)
        {
            TaskbarRecentFileDeleted?.Invoke(this, recentFile);
        }

        void IMessageCallbacks.PublishDeleteRecentLocation(TreeItemVM recentLocation)
        {
            RecentLocationDeleted?.Invoke(this, recentLocation);
        }

        void IMessageCallbacks.PublishDeleteRecentSearch(SearchVM recentSearchVM)
        {
            RecentSearchDeleted?.Invoke(this, recentSearchVM);
        }

        void IMessageCallbacks.PublishFavoriteUpdates()
        {
            FavoritesUpdated?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// The service sends the saved favourites; subscribers reload them as on PublishFavoriteUpdates.
        /// </summary>
        void IMessageCallbacks.PublishFavourites(FavouriteRootVM favourites, bool forceSave)
        {
            // The favourites and forceSave arguments are not forwarded; subscribers get only
            // EventArgs.Empty.
            FavoritesUpdated?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// A recent search added again or moved to the top; reported like a new one, with its own access time.
        /// </summary>
        void IMessageCallbacks.PublishSearchUpdated(SearchVM recentSearchVM)
        {
            // The access time is read from the search itself, and the arguments are evaluated only
            // when RecentSearchAdded has subscribers, so a null recentSearchVM throws a
            // NullReferenceException in that case and is ignored otherwise.
            RecentSearchAdded?.Invoke(this, recentSearchVM, recentSearchVM.LastAccessed);
        }

        void IMessageCallbacks.PublishLicenceChanged(RallaVikLicence licence)
        {
            LicenceChanged?.Invoke(this, licence);
        }

        void IMessageCallbacks.PublishNewRecentFiles(List<RecentFileItem> newRecentFiles)
        {
            RecentFilesAdded?.Invoke(this, newRecentFiles);
        }

        void IMessageCallbacks.PublishNewRecentFileTaskbar(RecentFileItem newRecentFile, int index)
        {
            TaskbarRecentFileAdded?.Invoke(this, newRecentFile, index);
        }

        void IMessageCallbacks.PublishNewRecentLocation(TreeItemVM recentLocation)
        {
            RecentLocationAdded?.Invoke(this, recentLocation);
        }

        void IMessageCallbacks.PublishNewRecentSearch(SearchVM newRecentSearchVM, DateTime lastAccessed)
        {
            // Here the access time arrives as a separate argument and is passed on as given, not
            // read from newRecentSearchVM.LastAccessed.
            RecentSearchAdded?.Invoke(this, newRecentSearchVM, lastAccessed);
        }

        void IMessageCallbacks.PublishQatUpdated(string state, Guid instanceId)
        {
            QatUpdated?.Invoke(this, state, instanceId);
        }

        void IMessageCallbacks.PublishServiceReady()
        {
            ServiceReady?.Invoke(this, EventArgs.Empty);
        }

        void IMessageCallbacks.UpdatedItems(IDMFItemsCollection items, string filterHash, List<string> changedIds, ItemFilter filter)
        {
            // The same items and changedIds references go to each handler in turn, so a handler
            // that changes them changes what later handlers see.
            ItemsUpdated?.Invoke(this, items, filterHash, changedIds, filter);
        }

        void IMessageCallbacks.UpdatedLiteItems(IDMFItemsCollection items, string filterHash, List<string> changedIds, ItemFilter filter)
        {
            LiteItemsUpdated?.Invoke(this, items, filterHash, changedIds, filter);
        }

        void IMessageCallbacks.UpdatedRecycleBinItems(IDMFItemsCollection items, string filterHash, List<string> changedIds, ItemFilter filter)
        {
            RecycleBinItemsUpdated?.Invoke(this, items, filterHash, changedIds, filter);
        }

        void IMessageCallbacks.PublishConfigurationDataUpdated(string fileOrFolderPath)
        {
            ConfigurationDataUpdated?.Invoke(this, fileOrFolderPath);
        }
    }
}
