// Stand-in for Microsoft.SharePoint.Client.FileCreationInformation (SharePoint CSOM, not served here).
using System.IO;

namespace Microsoft.SharePoint.Client
{
    public class FileCreationInformation
    {
        public Stream ContentStream { get; set; }

        public byte[] Content { get; set; }

        public string Url { get; set; }

        public bool Overwrite { get; set; }
    }
}
