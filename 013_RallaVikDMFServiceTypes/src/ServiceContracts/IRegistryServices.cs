/*
 * Session contract through which clients subscribe to IRegistryCallbacks notifications; the
 * session is required because callbacks need a duplex channel.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System.ServiceModel;

    [ServiceContract(
        CallbackContract = typeof(ServiceContracts.IRegistryCallbacks),
        SessionMode = SessionMode.Required,
        Namespace = "http://rallavik.com.au/localservices")]
    public interface IRegistryServices
    {
        /// <summary>
        /// Exposed on the wire as CheckReadyCallback.
        /// </summary>
        [OperationContract(Name = "CheckReadyCallback")]
        bool CheckReady();

        [OperationContract]
        bool RegistrySubscribe();

        [OperationContract]
        bool RegistryUnsubscribe();
    }
}
