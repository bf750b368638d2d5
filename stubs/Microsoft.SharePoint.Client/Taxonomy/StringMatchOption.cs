// Stand-in for Microsoft.SharePoint.Client.Taxonomy.StringMatchOption (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client.Taxonomy
{
    public enum StringMatchOption
    {
        StartsWith = 0,
        ExactMatch = 1
    }
}
