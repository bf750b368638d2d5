// Stand-in for Microsoft.SharePoint.Client.Taxonomy.Term (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class Term : ClientObject
    {
        public Term(ClientRuntimeContext context) : base(context)
        {
        }

        public Guid Id { get; internal set; }

        public string Name { get; internal set; }
    }
}
