// Stand-in for Microsoft.SharePoint.Client.ListTemplateCollection (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class ListTemplateCollection : ClientObjectCollection<ListTemplate>
    {
        public ListTemplateCollection(ClientRuntimeContext context) : base(context)
        {
        }

        public void Add(ListTemplate listTemplate) => AddItem(listTemplate);
    }
}
