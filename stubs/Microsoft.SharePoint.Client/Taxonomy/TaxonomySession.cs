// Stand-in for Microsoft.SharePoint.Client.Taxonomy.TaxonomySession (SharePoint CSOM, not served here).
using System;
using System.Linq;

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

        /// <summary>The farm's one term store, which also holds the enterprise keywords.</summary>
        public TermStore GetDefaultKeywordsTermStore() => GetDefaultSiteCollectionTermStore();

        public TermStoreCollection TermStores
        {
            get
            {
                TermStoreCollection stores = new TermStoreCollection(Context);
                stores.AddItem(GetDefaultSiteCollectionTermStore());
                return stores;
            }
        }
    }

    public class TermStoreCollection : ClientObjectCollection<TermStore>
    {
        public TermStoreCollection(ClientRuntimeContext context) : base(context)
        {
        }

        public TermStore GetById(Guid id)
        {
            TermStore store = Items.FirstOrDefault(s => s.Id == id);
            if (store == null)
            {
                InMemoryFarm.Fail("The term store does not exist.");
            }
            return store ?? new TermStore(Context) { Missing = true, Id = id };
        }
    }
}
