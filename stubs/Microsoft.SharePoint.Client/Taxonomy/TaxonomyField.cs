// Stand-in for Microsoft.SharePoint.Client.Taxonomy.TaxonomyField (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TaxonomyField : Field
    {
        public TaxonomyField(ClientRuntimeContext context) : base(context)
        {
        }

        public Guid TermSetId { get; set; }

        public Guid SspId { get; set; }

        public bool IsKeyword { get; set; }

        public bool AllowMultipleValues => TypeAsString == "TaxonomyFieldTypeMulti";
    }
}
