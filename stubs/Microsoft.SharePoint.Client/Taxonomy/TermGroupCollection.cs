// Stand-in for Microsoft.SharePoint.Client.Taxonomy.TermGroupCollection (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TermGroupCollection : ClientObjectCollection<TermGroup>
    {
        public TermGroupCollection(ClientRuntimeContext context) : base(context)
        {
        }
    }
}
