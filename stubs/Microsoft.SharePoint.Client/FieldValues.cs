// Stand-in for the CSOM field value types (SharePoint CSOM, not served here): lookup, user and URL values and the
// text field, as list items of the stand-in hold them.
namespace Microsoft.SharePoint.Client
{
    public class FieldLookupValue
    {
        public int LookupId { get; set; }

        public string LookupValue { get; set; }
    }

    public class FieldUserValue : FieldLookupValue
    {
        public string Email { get; set; }

        /// <summary>A value that names the user by login name; the server resolves it when the item is saved.</summary>
        public static FieldUserValue FromUser(string userName) => new FieldUserValue { LookupValue = userName };
    }

    public class FieldUrlValue
    {
        public string Url { get; set; }

        public string Description { get; set; }
    }

    public class FieldText : Field
    {
        public FieldText(ClientRuntimeContext context) : base(context)
        {
        }

        public int MaxLength { get; set; } = 255;
    }

    public enum CheckOutType
    {
        Online = 0,
        Offline = 1,
        None = 2
    }

    public class ListItemCollectionPosition
    {
        public string PagingInfo { get; set; }
    }
}
