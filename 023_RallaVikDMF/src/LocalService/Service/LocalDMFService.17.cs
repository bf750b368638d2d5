/*
 * Purges chosen recycle-bin entries of one item type after archiving them in a zip, and passes
 * favorite rename and remove requests on to FavoriteSyncManager. The purge waits on
 * s_recycleBinSemaphore and then loads the store from RecycleBinPath. It picks a zip name from the
 * filter's type and pauses RecycledItemsStoreWatcher while CreateRecycleItemsSnapShotZipFile runs.
 * Only then does it remove the matching items and save the store. The favorite methods only await
 * the manager and return its result.
 */
using DMFUtilities;
using Hangfire;
using Hangfire.SQLite;
using RallaVik.SharePoint.Types;
using RallaVik.DMF.LocalService.Library.Repositories;
using RallaVik.DMF.LocalService.Library.Services;
using RallaVik.DMF.LocalService.Models;
using RallaVik.DMF.LocalService.Service.Utilities;
using RallaVik.DMF.LocalService.Sync;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.DataTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.RecycleBin;
using Microsoft.VisualStudio.Threading;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Diagnostics.Eventing.Reader;
using System.Linq;
using System.Runtime.Remoting.Contexts;
using System.ServiceModel;
using System.Text.Json;
using System.Threading.Tasks;
using System.Windows.Media.Effects;
using static RallaVik.DMF.LocalService.Utilities.CSOPIConstants;
using static RallaVik.DMF.LocalService.Utilities.SOAPServicesDiscoveryConstants;
using static RallaVik.DMF.ServiceTypes.ServiceContracts.CSOPIConstants;


namespace RallaVik.DMF.LocalService.Service
{
[ServiceBehavior(
        InstanceContextMode = InstanceContextMode.Single,
        IncludeExceptionDetailInFaults = true,                                                
        UseSynchronizationContext = false,
        ConcurrencyMode = ConcurrencyMode.Multiple,
        Namespace = "http://services.example/localservices")]
    [CallbackBehavior(ConcurrencyMode = ConcurrencyMode.Multiple, UseSynchronizationContext = false)]
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
        /// <summary>
        /// Only entries whose id is in itemstoupdate and whose type equals filter.itemtype are
        /// archived and removed, and ids of any other type are ignored. If none match, an empty
        /// list still reaches CreateRecycleItemsSnapShotZipFile.
        /// </summary>
        private async Task RecycleBin_PurgeItemsAsync(RecycledItemFilter filter, List<Guid> itemstoupdate)
        {
            // The wait sits before the try, so Release in the finally runs only after the
            // semaphore was acquired.
            await s_recycleBinSemaphore.WaitAsync();

            try
            {
                // Loading the store, zipping and saving all block, so they run on a pool thread.
                // Awaiting that thread keeps the semaphore held until the save has finished.
                await Task.Run(() =>
                {

                    //Two step approach, first the items are recycled then the zipfile created and finally the recycled items are purged.
                    List<Guid> itemstodelete;

                    var recycleBinPath = RallaVik.DMF.Utilities.Constants.RecycleBinPath;
                    RecycledItemsStore RecycledItems = RecycledItemsStore.Load(recycleBinPath);

                    // This name is kept when the filter type matches none of the three checks
                    // below, and when an Outlook filter finds no Outlook items in the store.
                    var zipfilename = "Mixed";

                    if (filter.itemtype == RecycledItemTypes.OutlookItemType)
                    {
                        // For Outlook, the zip takes the ItemSaveAs of the first Outlook item in
                        // the whole store, which need not be one of the selected items.
                        var filteredItems = RecycledItems.RecycledItems.Where(p => p.RecycleProps.ItemType == RecycledItemTypes.OutlookItemType);
                        if (filteredItems.Count() > 0)
                            zipfilename = filteredItems.First().OutlookProps.ItemSaveAs;
                    }
                    if (filter.itemtype == RecycledItemTypes.MailRuleItemType)
                    {
                        zipfilename = RallaVik.DMF.WPFExtensions.RecycleBin.RecycledItem.MailRuleItemName;
                    }
                    if (filter.itemtype == RecycledItemTypes.SharePointSectionItemType)
                    {
                        zipfilename = RallaVik.DMF.WPFExtensions.RecycleBin.RecycledItem.SharePointSectionItemName;
                    }

                    //get a list of items to delete
                    itemstodelete = RecycledItems.RecycledItems.Where(p => itemstoupdate.Contains(p.RecycleProps.IdItem) && p.RecycleProps.ItemType == filter.itemtype).Select(p => p.RecycleProps.IdItem).ToList();

                    //Now create the zip file
                    DMFUtilities.Trace.WriteInformation("Starting Zipfile creation due to Housekeeping...");

                    // The watcher is paused while the zip is built so that the snapshot does not
                    // raise store-change handling. IsDisabled is reset to false in a finally, so it
                    // is restored even if CreateRecycleItemsSnapShotZipFile throws.
                    RecycledItemsStoreWatcher.IsDisabled = true;
                    try
                    {
                        var result = CreateRecycleItemsSnapShotZipFile(itemstodelete, zipfilename);
                        // Without an archive nothing is purged: the items stay in the store.
                        if (!result) return;
                    }
                    finally
                    {
                        RecycledItemsStoreWatcher.IsDisabled = false;
                    }

                    // This is logged only after the zip helper returned true, because a false
                    // result has already returned from the lambda.
                    DMFUtilities.Trace.WriteInformation("Completed Zipfile creation due to Housekeeping...");

                    //now purge the selected recycled items
                    RecycledItems.RecycledItems.RemoveAll(p => itemstoupdate.Contains(p.RecycleProps.IdItem) && p.RecycleProps.ItemType == filter.itemtype);
                    // The store is written back to the path it was loaded from. When the zip step
                    // fails this line is never reached, so the store file is left unchanged.
                    RecycledItems.Save(recycleBinPath);
                }
                );




            }
            finally
            {
                // Runs on every exit path, including the early return and any exception thrown
                // inside the Task.Run body.
                s_recycleBinSemaphore.Release();
            }
        }
        #region Favorites
        /// <summary>
        /// The arguments are not checked here; the boolean comes straight from FavoriteSyncManager.
        /// </summary>
        public async Task<bool> RemoveFavoriteItemOrGroupAsync(FavoriteNodeViewModel parentNode, IFavoriteNode itemToRemove)
        {
            return await FavoriteSyncManager.RemoveFavoriteItemOrGroupAsync(parentNode, itemToRemove);
        }

        public async Task<bool> RenameFavoriteItemOrGroupAsync(FavoriteNodeViewModel parentNode, IFavoriteNode itemToRename, String newName)
        {
            return await FavoriteSyncManager.RenameFavoriteItemOrGroupAsync(parentNode, itemToRename, newName);
        }
        #endregion


    }
}
