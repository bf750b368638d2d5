// Stand-in for Microsoft.SharePoint.Client.FieldLink (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client
{
    public class FieldLink : ClientObject
    {
        public FieldLink(ClientRuntimeContext context) : base(context)
        {
        }

        public Guid Id { get; internal set; }

        public string Name { get; internal set; }

        public string DisplayName { get; set; }

        public bool Hidden { get; set; }

        public bool ReadOnly { get; set; }

        public bool Required { get; set; }

        public bool ShowInDisplayForm { get; set; } = true;

        public void DeleteObject()
        {
            RemoveFromParent();
        }
    }
}
