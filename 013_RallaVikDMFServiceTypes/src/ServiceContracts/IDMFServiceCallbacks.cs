/*
 * Callback contract the DMF service invokes on session clients; both operations are one-way, so
 * the service never waits for the client's reply.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System.ServiceModel;

    public interface IDMFServiceCallbacks
    {
        #region Functions
        [OperationContract(IsOneWay = true)]
        void UpdateProgressPercent(FileProgressNotification notification);

        [OperationContract(IsOneWay = true, Name = "CheckReadyCallback")]
        void CheckReady();
        #endregion Functions
    }
}
