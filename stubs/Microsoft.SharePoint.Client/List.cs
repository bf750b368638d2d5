// Stand-in for Microsoft.SharePoint.Client.List (SharePoint CSOM, not served here): a list of the in-memory farm.
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class List : ClientObject
    {
        public List(ClientRuntimeContext context) : base(context)
        {
            ContentTypes = new ContentTypeCollection(context, this);
            Fields = new FieldCollection(context);
            Views = new ViewCollection(context, this);
            Items = new ListItemCollection(context);
        }

        public Web ParentWeb { get; internal set; }

        public Guid Id { get; internal set; }

        public string Title { get; set; }

        public string Description { get; set; }

        public int BaseTemplate { get; internal set; }

        public BaseType BaseType { get; internal set; }

        public string DocumentTemplateUrl { get; set; }

        public bool Hidden { get; set; }

        public bool IsApplicationList { get; set; }

        public bool ContentTypesEnabled { get; set; }

        public bool EnableVersioning { get; set; }

        public bool EnableMinorVersions { get; set; }

        public bool EnableModeration { get; set; }

        public bool ForceCheckout { get; set; }

        public string ParentWebUrl => ParentWeb?.ServerRelativeUrl;

        public BasePermissions EffectiveBasePermissions => ParentWeb?.EffectiveBasePermissions ?? InMemoryFarm.CurrentUserPermissions;

        public string SchemaXml => $"<List ID=\"{Id:B}\" Title=\"{System.Security.SecurityElement.Escape(Title)}\" ServerTemplate=\"{BaseTemplate}\" />";

        public int ItemCount => Items.Count;

        public Folder RootFolder { get; internal set; }

        public ContentTypeCollection ContentTypes { get; }

        public FieldCollection Fields { get; }

        public ViewCollection Views { get; }

        internal ListItemCollection Items { get; }

        public ListItem AddItem(ListItemCreationInformation parameters)
        {
            ListItem item = new ListItem(Context) { Id = Items.Count + 1, ParentList = this };
            if (ContentTypes.Count > 0)
            {
                item.ContentType = ContentTypes[0];
            }
            return Items.AddItem(item);
        }

        public ListItem GetItemById(int id)
        {
            ListItem item = Items.FirstOrDefault(i => i.Id == id);
            if (item == null)
            {
                InMemoryFarm.Fail("Item does not exist. It may have been deleted by another user.");
            }
            return item ?? new ListItem(Context) { Missing = true, Id = id, ParentList = this };
        }

        public ChangeToken CurrentChangeToken => ChangeToken.Now(3, Id);

        /// <summary>The farm keeps no change log: no changes.</summary>
        public ChangeCollection GetChanges(ChangeQuery query) => query.NoChanges(Context);

        public ListItemCollection GetItems(CamlQuery query)
        {
            return Items;
        }

        public void Update()
        {
        }

        public void DeleteObject()
        {
            RemoveFromParent();
        }
    }
}
