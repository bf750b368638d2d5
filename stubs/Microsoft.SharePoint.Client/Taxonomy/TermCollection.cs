// Stand-in for Microsoft.SharePoint.Client.Taxonomy.TermCollection (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TermCollection : ClientObjectCollection<Term>
    {
        public TermCollection(ClientRuntimeContext context) : base(context)
        {
        }
    }
}
