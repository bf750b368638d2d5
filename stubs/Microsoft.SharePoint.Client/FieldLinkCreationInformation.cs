// Stand-in for Microsoft.SharePoint.Client.FieldLinkCreationInformation (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class FieldLinkCreationInformation
    {
        public Field Field { get; set; }
    }
}
