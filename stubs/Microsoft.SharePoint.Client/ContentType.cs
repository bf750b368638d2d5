// Stand-in for Microsoft.SharePoint.Client.ContentType (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class ContentType : ClientObject
    {
        public ContentType(ClientRuntimeContext context) : base(context)
        {
            Fields = new FieldCollection(context);
            FieldLinks = new FieldLinkCollection(context);
        }

        public ContentTypeId Id { get; internal set; }

        public string StringId => Id?.StringValue;

        public string Name { get; set; }

        public string Description { get; set; }

        public string Group { get; set; }

        public string DocumentTemplate { get; set; }

        public bool ReadOnly { get; set; }

        public bool Sealed { get; set; }

        public bool Hidden { get; set; }

        public string SchemaXml => $"<ContentType ID=\"{StringId}\" Name=\"{System.Security.SecurityElement.Escape(Name)}\" />";

        public FieldCollection Fields { get; }

        public FieldLinkCollection FieldLinks { get; }

        public void Update(bool updateChildren)
        {
        }

        public void DeleteObject()
        {
            RemoveFromParent();
        }
    }
}
