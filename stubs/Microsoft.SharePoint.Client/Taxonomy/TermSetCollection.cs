// Stand-in for Microsoft.SharePoint.Client.Taxonomy.TermSetCollection (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TermSetCollection : ClientObjectCollection<TermSet>
    {
        public TermSetCollection(ClientRuntimeContext context) : base(context)
        {
        }
    }
}
