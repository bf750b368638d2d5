// Stand-in for Microsoft.SharePoint.Client.FieldCalculated (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class FieldCalculated : Field
    {
        public FieldCalculated(ClientRuntimeContext context) : base(context)
        {
        }

        public string Formula { get; set; }
    }
}
