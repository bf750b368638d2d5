/*
 * WCF duplex contract for a local service: a client holds a session, subscribes for messages
 * through IMessageCallbacks, and asks for recents, favourites, the Qat string and updates.
 */
using System;
using System.ServiceModel;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Models;

namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    /// <summary>
    /// WCF needs a session-capable channel to call back a client, so the callback contract requires
    /// SessionMode.Required.
    /// </summary>
    [ServiceContract(CallbackContract = typeof(IMessageCallbacks), SessionMode=SessionMode.Required, Namespace = "http://rallavik.com.au/localservices")]
    [ServiceKnownType("GetKnownTypes", typeof(RallaVik.DMF.ServiceTypes.KnownTypes))]
    public interface ILocalDMFService
    {
        /// <summary>
        /// Name sets the operation's wire name, so clients call GetRecentsCallback rather than
        /// GetRecents.
        /// </summary>
        [OperationContract(Name = "GetRecentsCallback")]
        RecentRootVM GetRecents();

        [OperationContract(Name = "GetFavouritesCallback")]
        FavouriteRootVM GetFavorites(Boolean forceRefresh = false);

        [OperationContract(Name = "GetQatCallback")]
        String GetQat();

        [OperationContract]
        void GetUpdates(IDMFItemsCollection filestocheck);

        [OperationContract]
        String ThrowException();

        [OperationContract]
        bool Subscribe();

        [OperationContract]
        bool Unsubscribe();

        [OperationContract(Name = "NotifyCallback")]
        void NotifyServiceReady();

        [OperationContract(Name = "CheckReadyCallback")]
        bool CheckReady();
    }
}
