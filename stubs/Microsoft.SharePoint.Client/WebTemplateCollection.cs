// Stand-in for Microsoft.SharePoint.Client.WebTemplateCollection (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class WebTemplateCollection : ClientObjectCollection<WebTemplate>
    {
        public WebTemplateCollection(ClientRuntimeContext context) : base(context)
        {
        }
    }
}
