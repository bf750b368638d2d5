// Stand-in for Microsoft.SharePoint.Client.ContentTypeId (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class ContentTypeId
    {
        public ContentTypeId(string stringValue)
        {
            StringValue = stringValue;
        }

        public string StringValue { get; }

        public override string ToString() => StringValue;
    }
}
