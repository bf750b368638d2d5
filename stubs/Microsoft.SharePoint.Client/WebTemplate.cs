// Stand-in for Microsoft.SharePoint.Client.WebTemplate (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class WebTemplate : ClientObject
    {
        public WebTemplate(ClientRuntimeContext context) : base(context)
        {
        }

        public string Name { get; internal set; }

        public string Title { get; internal set; }

        public uint Lcid { get; internal set; }

        public bool IsRootWebOnly { get; internal set; }

        public bool IsSubWebOnly { get; internal set; }
    }
}
