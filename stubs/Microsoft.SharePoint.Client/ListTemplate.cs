// Stand-in for Microsoft.SharePoint.Client.ListTemplate (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client
{
    public class ListTemplate : ClientObject
    {
        public ListTemplate(ClientRuntimeContext context) : base(context)
        {
        }

        public string InternalName { get; set; }

        public string Name { get; set; }

        public Guid FeatureId { get; set; }

        public int ListTemplateTypeKind { get; set; }

        public BaseType BaseType { get; set; }

        public bool Hidden { get; set; }
    }
}
