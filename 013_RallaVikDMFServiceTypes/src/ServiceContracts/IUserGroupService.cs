/*
 * Declares a WCF contract that reads users as XML from a node of login names, from a group, from a
 * whole site, or for a single login. Every operation takes a service path first.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System.ServiceModel;
    using System.Xml;

    [ServiceContract(Namespace = "http://vendor.example/localservices")]
    public interface IUserGroupService
    {
        [OperationContract]
        XmlNode GetUserCollection(string servicePath, XmlNode userLoginNames);

        [OperationContract]
        XmlNode GetUserCollectionFromGroup(string servicePath, string groupName);

        [OperationContract]
        XmlNode GetUserCollectionFromSite(string servicePath);

        [OperationContract]
        XmlNode GetUserInfo(string servicePath, string userLoginName);
    }
}
