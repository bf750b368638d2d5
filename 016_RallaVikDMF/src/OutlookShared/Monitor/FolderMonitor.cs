/*
 * Watches an Outlook folder and raises NewItem once for each mail item, using an in-memory cache
 * keyed by EntryID so an item seen again before its cache entry expires is skipped. On each add
 * the handler either handles only the added item or asks the folder for items whose monitored
 * property is at or after the last processed date. After a full pass it moves that date to now
 * minus one hour and saves the folder record as JSON. InitializeMonitoredFolder reloads that
 * record when the store file exists, so the date survives restarts. A static semaphore allows only
 * one add handler, across all instances, to run at a time.
 */
namespace RallaVik.DMF.OutlookShared.Monitor
{
    using System;
    using System.IO;
    using System.Runtime.Caching;
    using System.Runtime.InteropServices;
    using System.Threading;
    
    using DMFUtilities;

    using Microsoft.Office.Interop.Outlook;

    using Newtonsoft.Json;

    using WPFExtensions;

    using OutlookFolderMonitor;

    public partial class FolderMonitor : IDisposable
    {
        /// <summary>
        /// Holds one OutlookItem per EntryID. When an entry expires after _cacheExpirationInterval,
        /// the same item can raise NewItem again.
        /// </summary>
        private readonly MemoryCache _processedItems;
        private readonly TimeSpan _cacheExpirationInterval;
        private readonly Items _items;
        private readonly MonitoredFolder _monitoredFolder;
        private readonly MonitoredProperty _monitoredProperty;
        private readonly string _storeFilePath;
        private bool _disposed;
        /// <summary>
        /// Static, so it is shared by every FolderMonitor and handlers for different folders wait
        /// on each other; a count of one makes it a lock that works with await.
        /// </summary>
        private static readonly SemaphoreSlim s_folderMonitorSemaphore = new SemaphoreSlim(initialCount: 1, maxCount: 1);
        private const string StoreFolderName = "FolderMonitor";
        /// <summary>
        /// The last processed date is set to now minus this amount, so each query overlaps the
        /// previous run by an hour; live cache entries stop the overlap from raising an item twice.
        /// </summary>
        private readonly TimeSpan _maxClockSkew = TimeSpan.FromHours(1);
        public delegate void NewItemHandler(object sender, OutlookItemEventArgs e);
        public event NewItemHandler NewItem;
        /// <summary>
        /// When true, the handler skips the folder query and handles only the added item.
        /// </summary>
        private readonly bool _processCurrentItemOnly = false;
        /// <summary>
        /// A record built fresh from the folder has a null LastProcessedDate, which
        /// GetLastProcessedDateAsString treats as a first run.
        /// </summary>
        private MonitoredFolder InitializeMonitoredFolder(MAPIFolder folder)
        {
            if (!File.Exists(_storeFilePath))
            {
                Trace.WriteInformation($@"{nameof(InitializeMonitoredFolder)}: new monitor for Outlook folder: {folder.Name}");
                return MonitoredFolder.FromFolder(folder);
            }

            using (var sr = File.OpenText(_storeFilePath))
            {
                Trace.WriteInformation($@"{nameof(InitializeMonitoredFolder)}: existing monitor for Outlook folder: {folder.Name}");
                return (MonitoredFolder)new JsonSerializer().Deserialize(sr, typeof(MonitoredFolder));
            }
        }
        /// <summary>
        /// Example: LastProcessedDate is 09:00 and the handler runs at 12:00. It queries items
        /// dated 09:00 or later, passes each through the cache check, then stores 11:00. Neither
        /// single-item path moves the date.
        /// </summary>
        private async void FolderItemAddHandler(object mailItem)
        {
            var acquired = false;
            try
            {
                DMFApplication.Current.EnsureSynchronizationContext();
                // Waited on inside the try; the finally releases only a slot that was taken.
                await s_folderMonitorSemaphore.WaitAsync();
                acquired = true;
                if (_processCurrentItemOnly)
                {
                    Trace.WriteInformation($"{nameof(FolderItemAddHandler)}: Processing current mail item only due to _processCurrentItemOnly flag being enabled for folder {_monitoredFolder.Name}. Monitored Property: {_monitoredProperty}.");
                    ProcessMailItem(mailItem);
                    return;
                }
                var filter = GetFilterCriteria();
                var mailItems = _items.Restrict(filter); // server side restrictions ensures only items in DASL requirement are processed 
                // Handling the added item here means it still gets a chance when the filter
                // returns nothing.
                if (mailItems == null || mailItems.Count < 1)
                {
                    Trace.WriteInformation($"{nameof(FolderItemAddHandler)}: No mail items found in folder {_monitoredFolder.Name} to be processed. Monitored Property: {_monitoredProperty}. Processing current mail item only");
                    ProcessMailItem(mailItem);
                    return;
                }
                for (var x = 1; x <= mailItems.Count; x++) // note items start from 1
                {
                    ProcessMailItem(mailItems[x]);
                }
                // update the last run date to use on the next run
                _monitoredFolder.LastProcessedDate = DateTime.Now.Subtract(_maxClockSkew);
                PersistMonitoredFolder();
                Marshal.ReleaseComObject(mailItems);
            }
            catch (System.Exception ex)
            {
                Trace.WriteError($"{nameof(FolderItemAddHandler)}: {ex}");
            }
            finally
            {
                if (acquired) { s_folderMonitorSemaphore.Release(); }
            }
        }
        /// <summary>
        /// AddOrGetExisting returns null when the EntryID is newly added and returns the cached
        /// OutlookItem when the EntryID is already present, so only the first sighting raises
        /// NewItem. Subscribers receive the original COM item, not the snapshot. A failure is
        /// logged so that one bad item does not stop the loop.
        /// </summary>
        private void ProcessMailItem(dynamic mailItem)
        {
            try
            {
                var currentItem = OutlookItem.FromItem(mailItem);
                if (!(_processedItems.AddOrGetExisting(currentItem.EntryID, currentItem, new CacheItemPolicy { AbsoluteExpiration = DateTimeOffset.Now.Add(_cacheExpirationInterval) }) is OutlookItem))
                {
                    Trace.WriteInformation($"{nameof(FolderItemAddHandler)}: Raising newItem event for item with subject: {currentItem.Subject} for folder: {_monitoredFolder.Name}.");
                    NewItem?.Invoke(this, new OutlookItemEventArgs(mailItem));
                }
            }
            catch (System.Exception e)
            {
                Trace.WriteError($"{nameof(FolderItemAddHandler)}: Skipping processing of email item due to Exception: {e}");
            }
        }
        private string GetFilterCriteria()
        {
            var filterDate = GetLastProcessedDateAsString();
            // Example: the result is "[<property>] >= '<date>'", with the property name in square
            // brackets and the date in the current culture's short "g" format.
            var filter = $"[{_monitoredProperty}] >= '{filterDate}'";
            Trace.WriteInformation($"Filter to retrieve mail items for processing: {filter}");
            return filter;
        }
        
        /// <summary>
        /// Falls back to now minus the skew when no date is stored or when the stored date is not
        /// in the past, as after a clock change.
        /// </summary>
        private string GetLastProcessedDateAsString()
        {
            DateTime? lastProcessedDate = _monitoredFolder.LastProcessedDate;
            // create a new last processed date for first run
            if (lastProcessedDate == null) { return CreateNewLastProcessedDateAsString(); }
            Trace.WriteInformation($"Retrieved last processed date for monitored folder: {_monitoredFolder.Name}: {lastProcessedDate:o} ");
            if (lastProcessedDate >= DateTime.Now)
            {
                Trace.WriteInformation($"Last processed date for monitored folder is not in the past: {_monitoredFolder.Name}: {lastProcessedDate:o} ");
                return CreateNewLastProcessedDateAsString();
            }
            // The "g" format drops seconds, so the boundary falls to the whole minute and the
            // window can only widen.
            var lastProcessedDateString = lastProcessedDate.Value.ToString("g");
            Trace.WriteInformation($"Last processed date for monitored folder as string: {_monitoredFolder.Name}: {lastProcessedDateString}");
            return lastProcessedDateString;
        }
        private string CreateNewLastProcessedDateAsString()
        {
            var skewedTime = DateTime.Now.Subtract(_maxClockSkew);
            var skewedTimeString = skewedTime.ToString("g");
            Trace.WriteInformation($"Creating new last processed date: {skewedTimeString}");
            return skewedTimeString;
        }
        private void PersistMonitoredFolder()
        {
            // Creates the FolderMonitor folder under the store location when it is missing;
            // File.CreateText overwrites any earlier record.
            var storeLocation = Path.Combine(WindowsUtils.StoreLocation(), StoreFolderName);
            if (!Directory.Exists(storeLocation)) { Directory.CreateDirectory(storeLocation); }
            using (var sw = File.CreateText(_storeFilePath))
            {
                var serializer = new JsonSerializer();
                serializer.Serialize(sw, _monitoredFolder);
            }
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
    /// <summary>
    /// The JSON record saved between runs. The private constructor makes FromFolder the way code
    /// creates one, and Json.NET can still use it when reading the file.
    /// </summary>
    public class MonitoredFolder
    {
        public string StoreID { get; set; }
        public string EntryID { get; set; }
        public string Name { get; set; }
        public DateTime? LastProcessedDate { get; set; }
        private MonitoredFolder() { }
        /// <summary>
        /// LastProcessedDate is left null, which marks a first run.
        /// </summary>
        public static MonitoredFolder FromFolder(MAPIFolder folder)
        {
            return new MonitoredFolder
            {
                EntryID = folder.EntryID,
                Name = folder.Name,
                StoreID = folder.StoreID,
            };
        }

    }
    /// <summary>
    /// Carries the raw item, typed as object, to NewItem subscribers.
    /// </summary>
    public class OutlookItemEventArgs : EventArgs
    {
        public object Item { get; }
        public OutlookItemEventArgs(object item)
        {
            Item = item;
        }
    }
}
