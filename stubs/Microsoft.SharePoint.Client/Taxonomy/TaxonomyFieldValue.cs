// Stand-in for Microsoft.SharePoint.Client.Taxonomy.TaxonomyFieldValue(Collection) (SharePoint CSOM, not served here).
using System.Collections.Generic;

namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TaxonomyFieldValue
    {
        public string Label { get; set; }

        public string TermGuid { get; set; }

        public int WssId { get; set; } = -1;
    }

    public class TaxonomyFieldValueCollection : List<TaxonomyFieldValue>
    {
    }
}
