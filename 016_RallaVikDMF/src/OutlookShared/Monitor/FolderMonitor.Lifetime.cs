namespace RallaVik.DMF.OutlookShared.Monitor
{
    using System;
    using System.IO;
    using System.Runtime.Caching;

    using DMFUtilities;

    using Microsoft.Office.Interop.Outlook;

    public partial class FolderMonitor
    {
        /// <summary>
        /// Watches the folder's items: each item added (and, unless processCurrentItemOnly, each item whose monitored
        /// date is past the last run) raises NewItem once per cache interval. The folder's state is kept as JSON in
        /// the store folder, one file per folder.
        /// </summary>
        public FolderMonitor(MAPIFolder folder, MonitoredProperty monitoredProperty, bool processCurrentItemOnly)
        {
            _monitoredProperty = monitoredProperty;
            _processCurrentItemOnly = processCurrentItemOnly;
            _cacheExpirationInterval = TimeSpan.FromHours(1);
            _processedItems = new MemoryCache($"{StoreFolderName}_{folder.EntryID}");
            _storeFilePath = Path.Combine(WindowsUtils.StoreLocation(), StoreFolderName, folder.EntryID + ".json");
            _monitoredFolder = InitializeMonitoredFolder(folder);
            _items = folder.Items;
            _items.ItemAdd += FolderItemAddHandler;
        }

        protected virtual void Dispose(bool disposing)
        {
            if (_disposed) return;
            if (disposing)
            {
                _items.ItemAdd -= FolderItemAddHandler;
                _processedItems.Dispose();
            }
            _disposed = true;
        }
    }
}
