// Stand-in for Microsoft.SharePoint.Client.WebCreationInformation (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class WebCreationInformation
    {
        public string Url { get; set; }

        public string Title { get; set; }

        public string Description { get; set; }

        public bool UseSamePermissionsAsParentSite { get; set; }

        public string WebTemplate { get; set; }

        public int Language { get; set; }
    }
}
