/*
 * Declares a WCF contract whose operations take URLs or ids and either return XML info or a
 * version string, or record location changes. CheckReady here returns a bool, unlike the void
 * CheckReady in the other contracts.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System.ServiceModel;
    using System.Xml;

    [ServiceContract(Namespace = "http://vendor.example/localservices")]
    public interface IUDNService
    {
        [OperationContract]
        bool CheckReady();

        [OperationContract]
        XmlElement GetInfo(string url);

        [OperationContract]
        void UpdateLocationForId(string id, string oldserverrealtiveurl, string newserverrelativeurl, string oldserverurl);

        [OperationContract]
        string GetVersion(string url);

        [OperationContract]
        void EnsureLocationForDocumentId(string documentId, string oldFileUrl, string newFileUrl);
    }
}
