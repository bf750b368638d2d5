/*
 * Sends list queries to the local list service for one site path, which is stored in Path. Each
 * method makes one synchronous call through ServiceClient.ListService, captures the XmlNode the
 * service returns, and hands it back. ServiceProxy.RunOnChannel may retry a failed call other than
 * a FaultException before it rethrows.
 */
using System.Xml;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;

namespace RallaVik.DMF.ServiceProxy
{
    public class ListsServiceClient
    {
        public string Path { get; set; }
        public int Timeout { get; set; }

        public Server Server { get; set; }

        public ListsServiceClient(string url, Server server)
        {
            Path = url;
            Server = server;
            Timeout = server.timeout;
        }

        public XmlNode GetList(string listName)
        {
            XmlNode result = null;
            // An empty webUrl is sent here, so this call is the same as GetList(listName,
            // string.Empty).
            ServiceClient.ListService.RunOnChannel(
                proxy => result = proxy.GetList(Path, listName, string.Empty));
            return result;
        }

        public XmlNode GetList(string listName, string webUrl)
        {
            XmlNode result = null;
            ServiceClient.ListService.RunOnChannel(
                proxy => result = proxy.GetList(Path, listName, webUrl));
            return result;
        }

        public XmlNode GetListContentType(string listTitle, string contentTypeId, string webUrl)
        {
            XmlNode result = null;
            ServiceClient.ListService.RunOnChannel(
                proxy => result = proxy.GetListContentType(Path, listTitle, contentTypeId, webUrl));
            return result;
        }

        public XmlNode GetListContentTypes(string listTitle, string contentTypeId, string webUrl)
        {
            XmlNode result = null;
            ServiceClient.ListService.RunOnChannel(
                proxy => result = proxy.GetListContentTypes(Path, listTitle, contentTypeId, webUrl));
            return result;
        }

        public XmlNode GetListItems(string listName, string viewName, XmlNode query, XmlNode viewFields, string rowLimit, XmlNode queryOptions, string webId)
        {
            XmlNode result = null;
            ServiceClient.ListService.RunOnChannel(
                proxy => result = proxy.GetListItems(Path, listName, viewName, (XmlElement)query, (XmlElement)viewFields, rowLimit, (XmlElement)queryOptions, webId));
            return result;
        }
    }
}
