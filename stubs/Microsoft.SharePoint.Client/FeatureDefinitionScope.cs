// Stand-in for Microsoft.SharePoint.Client.FeatureDefinitionScope (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public enum FeatureDefinitionScope
    {
        None = 0,
        Farm = 1,
        Site = 2,
        Web = 3
    }
}
