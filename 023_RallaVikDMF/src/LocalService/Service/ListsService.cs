/*
 * Exposes SharePoint list lookups as a WCF service by forwarding each call to a new DMF lists
 * client built for the target web, then casting the result to XmlElement. When no web URL is
 * given, it is derived from the item URL. One shared instance serves all calls concurrently and
 * keeps no state between calls.
 */
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using System.ServiceModel;
using System.Xml;
using CoreListsService = RallaVik.SharePoint.WebServices.Core.ListsService;
using DmfListsService = RallaVik.SharePoint.WebServices.DMF.ListsService;

namespace RallaVik.DMF.LocalService.Service
{
  /// <summary>
  /// Single instance with Multiple concurrency means calls run in parallel on one object; the
  /// methods read no fields and build a fresh client per call.
  /// </summary>
  [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single,
    IncludeExceptionDetailInFaults = true,
    UseSynchronizationContext = false,
    ConcurrencyMode = ConcurrencyMode.Multiple,
    Namespace = "http://rallavik.com.au/localservices"
    )]
  public class ListsService : IListsService
  {
    /// <summary>
    /// Only instance; the private constructor prevents others being created.
    /// </summary>
    public static ListsService Current { get; }


    static ListsService()
    {
      Current = new ListsService();
    }

    private ListsService() { }

    public void CheckReady()
    {

    }


    public XmlElement GetList(string url, string listName, string webUrl)
    {
      // A null, empty or whitespace webUrl falls back to the web derived from url; a supplied
      // webUrl is used as given.
      if (string.IsNullOrWhiteSpace(webUrl))
        webUrl = LiteServerUtils.GetWebUrlFromUrl(url);

      // The call is made through the core base type, and a result that is not an XmlElement throws
      // InvalidCastException.
      return (XmlElement)((CoreListsService)new DmfListsService(webUrl, true)).GetList(listName);

    }

    public XmlElement GetListContentType(string url, string listTitle, string contentTypeId, string webUrl)
    {
      if (string.IsNullOrWhiteSpace(webUrl))
        webUrl = LiteServerUtils.GetWebUrlFromUrl(url);

      return (XmlElement)((CoreListsService)new DmfListsService(webUrl, true)).GetListContentType(listTitle, contentTypeId);

    }

    public XmlElement GetListContentTypes(string url, string listTitle, string contentTypeId, string webUrl)
    {
      if (string.IsNullOrWhiteSpace(webUrl))
        webUrl = LiteServerUtils.GetWebUrlFromUrl(url);

      return (XmlElement)((CoreListsService)new DmfListsService(webUrl, true)).GetListContentTypes(listTitle, contentTypeId);
    }

    public XmlElement GetListItems(string url, string listName, string viewName, XmlElement query, XmlElement viewFields, string rowLimit, XmlElement queryOptions, string webId)
    {
      // There is no webUrl parameter here, so the web always comes from url, and webId is passed
      // through unchanged.
      return (XmlElement)((CoreListsService)new DmfListsService(LiteServerUtils.GetWebUrlFromUrl(url), true)).GetListItems(listName, viewName, query, viewFields, rowLimit
        , queryOptions, webId);
    }
  }
}
