// Stand-in for Microsoft.SharePoint.Client.File (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class File : ClientObject
    {
        public File(ClientRuntimeContext context) : base(context)
        {
        }

        public string Name { get; internal set; }

        public string ServerRelativeUrl { get; internal set; }

        internal byte[] Content { get; set; }

        public long Length => Content?.LongLength ?? 0;

        public void DeleteObject()
        {
            RemoveFromParent();
        }
    }
}
