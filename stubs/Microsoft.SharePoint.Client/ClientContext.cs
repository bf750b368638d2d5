// Stand-in for Microsoft.SharePoint.Client.ClientContext (SharePoint CSOM, not served here): a URL of the in-memory farm
// works against it; any other URL against the server's site collections, read into the same object model (ServerFarm).
using System;
using System.Xml.Linq;

namespace Microsoft.SharePoint.Client
{
    public class ClientContext : ClientRuntimeContext
    {
        public ClientContext(string webFullUrl) : base(webFullUrl)
        {
        }

        public ClientContext(Uri webFullUrl) : base(webFullUrl?.AbsoluteUri)
        {
        }

        private ServerFarm _server;

        /// <summary>The server's site collections as this context read them (null for a URL of the in-memory farm).</summary>
        internal ServerFarm Server => InMemoryFarm.Holds(Url) ? null : _server ?? (_server = ServerFarm.Read(this));

        /// <summary>The web at the context's URL (an empty web when there is none).</summary>
        public Web Web => InMemoryFarm.FindWeb(Url) ?? Server?.FindWeb(Url) ?? new Web(this);

        /// <summary>The site collection that holds the context's URL.</summary>
        public Site Site => InMemoryFarm.SiteOf(this) ?? new Site(this);

        /// <summary>A URL of the in-memory farm is answered by the farm; for any other the changes go to the server.</summary>
        public override void ExecuteQuery()
        {
            if (!InMemoryFarm.Holds(Url))
            {
                Server.Write();
            }
            InMemoryFarm.Execute();
        }

        /// <summary>Posts a body to the site's client.svc and returns the server's answer: ServerFarm's form, or CSOM's
        /// JSON answer of a server that holds no state for the stand-in.</summary>
        internal string ProcessQuery(string body)
        {
            string response = ExecuteRequest("_vti_bin/client.svc/ProcessQuery", "text/xml; charset=utf-8", body, string.Empty).TrimStart();
            return response.StartsWith("<") || response.StartsWith("[") ? response : throw new ClientRequestException("Cannot contact site at the specified URL " + Url + ".");
        }

        /// <summary>Asks the site's sites.asmx for a new form digest, as CSOM does.</summary>
        public FormDigestInfo GetFormDigestDirect()
        {
            XNamespace soap = "http://schemas.xmlsoap.org/soap/envelope/";
            XNamespace sp = "http://schemas.microsoft.com/sharepoint/soap/";
            string body = new XElement(soap + "Envelope", new XElement(soap + "Body", new XElement(sp + "GetUpdatedFormDigestInformation"))).ToString();
            XDocument response = XDocument.Parse(ExecuteRequest("_vti_bin/sites.asmx", "text/xml; charset=utf-8", body, "<", sp.NamespaceName + "GetUpdatedFormDigestInformation"));
            XElement result = response.Root.Element(soap + "Body")?.Element(sp + "GetUpdatedFormDigestInformationResponse")?.Element(sp + "GetUpdatedFormDigestInformationResult");
            if (result == null)
            {
                throw new ClientRequestException("Cannot contact site at the specified URL " + Url + ".");
            }
            return new FormDigestInfo
            {
                DigestValue = (string)result.Element(sp + "DigestValue"),
                Expiration = DateTime.UtcNow.AddSeconds((int?)result.Element(sp + "TimeoutSeconds") ?? 0)
            };
        }
    }
}
