/*
 * Declares a WCF contract of list lookups that return raw XmlElement fragments, so callers parse
 * list, content type and item XML themselves.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System.ServiceModel;
    using System.Xml;

    [ServiceContract(Namespace = "http://rallavik.com.au/localservices")]
    public interface IListsService
    {
        [OperationContract]
        void CheckReady();

        [OperationContract]
        XmlElement GetList(string url, string listName, string webUrl);

        [OperationContract]
        XmlElement GetListContentType(string url, string listTitle, string contentTypeId, string webUrl);

        [OperationContract]
        XmlElement GetListContentTypes(string url, string listTitle, string contentTypeId, string webUrl);

        /// <summary>
        /// Query, view fields and query options go in as XML fragments while rowLimit is a string,
        /// so the contract checks none of them.
        /// </summary>
        [OperationContract]
        XmlElement GetListItems(string url, string listName, string viewName, XmlElement query, XmlElement viewFields, string rowLimit, XmlElement queryOptions, string webId);
    }
}
