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

        private static readonly System.Collections.Generic.Dictionary<string, string> s_imported = new System.Collections.Generic.Dictionary<string, string>();

        public string ImportWarnings { get; private set; }

        /// <summary>The configuration last imported for the owner (null when none was).</summary>
        public ClientResult<string> ExportSearchConfiguration(SearchObjectOwner owner)
        {
            return new ClientResult<string>(s_imported.TryGetValue(owner.Context.Url + "|" + owner.Level, out string configuration) ? configuration : null);
        }

        /// <summary>Checks and takes the configuration; the farm has no search service that would use it.</summary>
        public void ImportSearchConfiguration(SearchObjectOwner owner, string searchConfiguration)
        {
            try
            {
                XDocument.Parse(searchConfiguration);
                ImportWarnings = string.Empty;
                s_imported[owner.Context.Url + "|" + owner.Level] = searchConfiguration;
            }
            catch (System.Xml.XmlException ex)
            {
                InMemoryFarm.Fail("The search configuration is not valid. " + ex.Message);
            }
        }
    }
}
