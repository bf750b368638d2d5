// Stand-in for Microsoft.SharePoint.Client.ResourcePath (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class ResourcePath
    {
        public ResourcePath(string decodedUrl)
        {
            DecodedUrl = decodedUrl;
        }

        public string DecodedUrl { get; }

        public static ResourcePath FromDecodedUrl(string decodedUrl) => new ResourcePath(decodedUrl);
    }
}
