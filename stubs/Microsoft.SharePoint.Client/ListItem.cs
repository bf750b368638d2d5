// Stand-in for Microsoft.SharePoint.Client.ListItem (SharePoint CSOM, not served here).
using System.Collections.Generic;

namespace Microsoft.SharePoint.Client
{
    public class ListItem : ClientObject
    {
        public ListItem(ClientRuntimeContext context) : base(context)
        {
        }

        public List ParentList { get; internal set; }

        public int Id { get; internal set; }

        public ContentType ContentType { get; internal set; }

        public File File { get; internal set; }

        public Folder Folder { get; internal set; }

        public BasePermissions EffectiveBasePermissions => ParentList?.EffectiveBasePermissions ?? InMemoryFarm.CurrentUserPermissions;

        public Dictionary<string, object> FieldValues { get; } = new Dictionary<string, object>();

        public object this[string fieldName]
        {
            get => FieldValues.TryGetValue(fieldName, out object value) ? value : null;
            set => FieldValues[fieldName] = value;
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
