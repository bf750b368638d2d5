// Stand-in for Microsoft.SharePoint.Client.Search.Portability.SearchConfigurationPortability (SharePoint CSOM, not served here).
using System.Xml.Linq;
using Microsoft.SharePoint.Client.Search.Administration;

namespace Microsoft.SharePoint.Client.Search.Portability
{
    public class SearchConfigurationPortability : ClientObject
    {
        public SearchConfigurationPortability(ClientRuntimeContext context) : base(context)
        {
        }

        public string ImportWarnings { get; private set; }

        /// <summary>Checks and takes the configuration; the farm has no search service that would use it.</summary>
        public void ImportSearchConfiguration(SearchObjectOwner owner, string searchConfiguration)
        {
            try
            {
                XDocument.Parse(searchConfiguration);
                ImportWarnings = string.Empty;
            }
            catch (System.Xml.XmlException ex)
            {
                InMemoryFarm.Fail("The search configuration is not valid. " + ex.Message);
            }
        }
    }
}
