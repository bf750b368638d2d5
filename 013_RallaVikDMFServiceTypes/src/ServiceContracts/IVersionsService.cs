/*
 * Declares a WCF contract for file version history. Each call names a file by URL and file name,
 * and every operation except CheckReady returns its result as an XmlElement.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System.ServiceModel;
    using System.Xml;

    [ServiceContract(Namespace = "http://vendor.example/localservices")]
    public interface IVersionsService
    {
        [OperationContract]
        void CheckReady();
        [OperationContract]
        XmlElement DeleteAllVersions(string url, string fileName);
        [OperationContract]
        XmlElement DeleteVersion(string url, string fileName, string fileVersion);
        /// <summary>
        /// Only this operation also takes a web path, a list id and a unique id.
        /// </summary>
        [OperationContract]
        XmlElement GetVersions(string url, string fileName, string webPath, string listId, string uniqueId);
        [OperationContract]
        XmlElement RestoreVersion(string url, string fileName, string fileVersion);
    }
}
