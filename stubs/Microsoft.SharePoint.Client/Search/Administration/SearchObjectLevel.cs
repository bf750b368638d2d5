// Stand-in for Microsoft.SharePoint.Client.Search.Administration.SearchObjectLevel (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client.Search.Administration
{
    public enum SearchObjectLevel
    {
        SPWeb = 0,
        SPSite = 1,
        SPSiteSubscription = 2,
        Ssa = 3
    }
}
