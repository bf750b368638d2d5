// Stand-in for Microsoft.SharePoint.Client.Search.Administration.SearchObjectOwner (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client.Search.Administration
{
    public class SearchObjectOwner : ClientObject
    {
        public SearchObjectOwner(ClientRuntimeContext context, SearchObjectLevel level) : base(context)
        {
            Level = level;
        }

        public SearchObjectLevel Level { get; }
    }
}
