// Stand-in for Microsoft.SharePoint.Client.ListCreationInformation (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class ListCreationInformation
    {
        public string Title { get; set; }

        public string Url { get; set; }

        public string Description { get; set; }

        public int TemplateType { get; set; }

        public System.Guid TemplateFeatureId { get; set; }

        public QuickLaunchOptions QuickLaunchOption { get; set; }
    }

    public enum QuickLaunchOptions
    {
        Off = 0,
        On = 1,
        DefaultValue = 2
    }
}
