/*
 * Declares the WCF operations through which the service pushes notifications to connected clients.
 * These cover refreshed item lists keyed by a filter hash, and changes to recent searches, files
 * and locations and to favourites. They also cover the quick access toolbar, licence and
 * readiness, authentication prompts, remote commands and configuration data. Every operation is
 * marked IsOneWay, so the sender does not wait for a reply, and no method returns a value.
 */
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using System;
using System.Collections.Generic;
using System.ServiceModel;
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    /// <summary>
    /// WCF calls the static GetKnownTypes method on KnownTypes to learn which concrete types may
    /// arrive where a parameter is declared as an interface or base type, such as
    /// IDMFItemsCollection. A concrete type missing from that list cannot be serialized.
    /// </summary>
    [ServiceKnownType("GetKnownTypes", typeof(KnownTypes))]
    public interface IMessageCallbacks
    {
        /// <summary>
        /// The three Updated operations share one shape: the collection, the hash of the filter it
        /// was loaded for, the ids of changed items and the filter itself. This is the same
        /// parameter list as the UpdatedItems delegate in RallaVik.DMF.Types.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        void UpdatedItems(IDMFItemsCollection item, string filterHash, List<string> changedIds, ItemFilter filter);
        [OperationContract(IsOneWay = true)]
        void UpdatedLiteItems(IDMFItemsCollection item, string filterHash, List<string> changedIds, ItemFilter filter);
        [OperationContract(IsOneWay = true)]
        void UpdatedRecycleBinItems(IDMFItemsCollection item, string filterHash, List<string> changedIds, ItemFilter filter);

        [OperationContract(IsOneWay = true)]
        void PublishFavoriteUpdates();

        [OperationContract(IsOneWay = true)]
        void PublishNewRecentSearch(SearchVM newRecentSearchVM, DateTime lastAccessed);

        [OperationContract(IsOneWay = true)]
        void PublishNewRecentFiles(List<RecentFileItem> newRecentFiles);

        [OperationContract(IsOneWay = true)]
        void PublishNewRecentFileTaskbar(RecentFileItem newRecentFile, int index = 0);

        [OperationContract(IsOneWay = true)]
        void PublishNewRecentLocation(TreeItemVM recentLocation);

        [OperationContract(IsOneWay = true)]
        void PublishDeleteRecentSearch(SearchVM recentSearchVM);

        [OperationContract(IsOneWay = true)]
        void PublishSearchUpdated(SearchVM recentSearchVM);

        [OperationContract(IsOneWay = true)]
        void PublishFavourites(FavouriteRootVM favourites, bool forceSave);

        [OperationContract(IsOneWay = true)]
        void PublishDeleteRecentFile(RecentFileItem recentFile);

        [OperationContract(IsOneWay = true)]
        void PublishDeleteRecentFileTaskbar(RecentFileItem recentFile);

        [OperationContract(IsOneWay = true)]
        void PublishDeleteRecentLocation(TreeItemVM recentLocation);

        [OperationContract(IsOneWay = true)]
        void PublishQatUpdated(string state, Guid instanceId);

        [OperationContract(IsOneWay = true)]
        void PublishServiceReady();

        [OperationContract(IsOneWay = true)]
        void PublishLicenceChanged(RallaVikLicence licence);

        [OperationContract(IsOneWay = true)]
        void AuthPrompt(IntPtr promptHandle);

        [OperationContract(IsOneWay = true)]
        void AuthPromptComplete();

        [OperationContract(IsOneWay = true)]
        void ProcessExecuteCommand(WPFExtensions.Commands.RemoteCommand command);

        [OperationContract(IsOneWay = true)]
        void PublishConfigurationDataUpdated(string fileOrFolderPath);
    }

 
}
