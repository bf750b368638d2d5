namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System;
    using System.ServiceModel;
    using System.Threading.Tasks;

    /// <summary>Async methods that the DMF service calls to notify the DMF user of events.</summary>
    /// <remarks>These methods have been separated out from the main <see cref="IDMFServiceAsync"/> interface so that they can be
    /// called without a session, when request from a non-DMF user.</remarks>
    [ServiceContract(
        CallbackContract = typeof(ServiceContracts.IDMFServiceCallbacks),
        SessionMode = SessionMode.Required,
        Namespace = "http://rallavik.com.au/localservices")]
    public interface IDMFServiceAsyncCallbacks
    {
        /// <summary>
        /// Check the connection that has subscribed to us is correct.
        /// </summary>
        [OperationContract(Name = "CheckReadyAsyncCallback")]
        void CheckReady();

        /// <summary>
        /// The Name values give these operations wire names that differ from the IDMFServiceAsync
        /// operations with the same method names. Clients bind to these Name values, so the method
        /// names can change but the Names cannot.
        /// </summary>
        [OperationContract(Name = "DownloadFileAsyncCallback")]
        Task DownloadFile(string filePath, string localpath, Guid id);

        [OperationContract(Name = "SubscribeFileAsyncCallback")]
        bool Subscribe();

        [OperationContract(Name = "UnsubscribeFileAsyncCallback")]
        bool Unsubscribe();
    }
}
