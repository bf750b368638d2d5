// Stand-in for Microsoft.SharePoint.Client.ClientContext (SharePoint CSOM, not served here).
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

        /// <summary>The web at the context's URL in the in-memory farm (an empty web for any other URL).</summary>
        public Web Web => InMemoryFarm.FindWeb(Url) ?? new Web(this);

        /// <summary>The site collection that holds the context's URL in the in-memory farm.</summary>
        public Site Site => InMemoryFarm.FindSite(Url) ?? new Site(this);

        /// <summary>A URL of the in-memory farm is answered by the farm; any other goes to the server.</summary>
        public override void ExecuteQuery()
        {
            if (InMemoryFarm.Holds(Url))
            {
                InMemoryFarm.Execute();
                return;
            }
            base.ExecuteQuery();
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
