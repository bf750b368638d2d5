// Stand-in for Microsoft.SharePoint.Client.ContentTypeCreationInformation (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class ContentTypeCreationInformation
    {
        public string Id { get; set; }

        public string Name { get; set; }

        public string Description { get; set; }

        public string Group { get; set; }
    }
}
