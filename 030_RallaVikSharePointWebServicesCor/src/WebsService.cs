using RallaVik.SharePoint.WebServices.Core.Webs;
using System;
using System.Web.Services.Protocols;
using System.Xml;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// Wraps webs.asmx for site lookups. Calls share the pooling, authentication and logging in
    /// invokeWebMethod.
    /// </summary>
    public abstract class WebsService : mvSPwebService<Webs.Webs>
    {

        public WebsService(string serverPath)
            : base(serverPath)
        {
            // Combined with the mapped path to form the service Url.
            serviceRelPath = "/_vti_bin/webs.asmx";
        }

        public WebsService(string serverPath, bool isWebpath) : base(serverPath, isWebpath)
        {
            serviceRelPath = "/_vti_bin/webs.asmx";
        }

        private Webs.Webs websService
        {
            get
            {
                return service;
            }
        }


        /// <summary>
        /// Returns the Url for the Site in which the specified page is found
        /// </summary>
        /// <param name="pageUrl">The full web url to any page in an SPWeb</param>
        /// <returns>The Url for the SPWeb containing the page</returns>
        public string WebUrlFromPageUrl(string pageUrl)
        {
            // A null result passes through as null. Any other non-string result throws on the
            // cast.
            return (string)invokeWebMethod(() => websService.WebUrlFromPageUrl(pageUrl));
        }

        /// <summary>
        /// Returns a Node that represents a Content Type. The ContentTypeId is the id of the ContentType. Contains dataset information stored on this content type
        /// </summary>
        /// <param name="contentTypeId">The Content Type Id</param>
        public XmlNode GetContentType(string contentTypeId)
        {
            // Throws on the cast if the executor returns something other than a node.
            return (XmlNode)invokeWebMethod(() => websService.GetContentType(contentTypeId));
        }

        /// <summary>
        /// Returns a collection of web sites (descendants of the current site), each containing the title and Url of the site, the Url of the site image, and the description of the site
        /// </summary>
        public XmlNode GetWebCollection()
        {
            return (XmlNode)invokeWebMethod(() => websService.GetWebCollection());
        }

        public XmlNode GetWeb(string url)
        {
            // The Url is passed unchanged. It is not mapped through ServicePool.
            return (XmlNode)invokeWebMethod(() => websService.GetWeb(url));
        }

    }
}
