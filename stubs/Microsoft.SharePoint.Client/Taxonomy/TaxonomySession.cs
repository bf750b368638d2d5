// Stand-in for Microsoft.SharePoint.Client.Taxonomy.TaxonomySession (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TaxonomySession : ClientObject
    {
        private TaxonomySession(ClientRuntimeContext context) : base(context)
        {
        }

        public static TaxonomySession GetTaxonomySession(ClientRuntimeContext context)
        {
            return new TaxonomySession(context);
        }

        /// <summary>The farm keeps one term store per tenant (host name).</summary>
        public TermStore GetDefaultSiteCollectionTermStore()
        {
            return InMemoryFarm.GetTermStore(Context);
        }
    }
}
