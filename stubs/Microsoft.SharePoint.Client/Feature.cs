// Stand-in for Microsoft.SharePoint.Client.Feature (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client
{
    public class Feature : ClientObject
    {
        public Feature(ClientRuntimeContext context) : base(context)
        {
        }

        public Guid DefinitionId { get; internal set; }

        public string DisplayName { get; internal set; }
    }
}
