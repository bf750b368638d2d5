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

        /// <summary>The failure that loading this item reports while it stands for nothing (the item of a missing file).</summary>
        internal string MissingMessage { get; set; }

        internal override void Loaded(System.Linq.Expressions.LambdaExpression[] retrievals)
        {
            if (Missing && MissingMessage != null)
            {
                InMemoryFarm.Fail(MissingMessage, "System.IO.FileNotFoundException");
            }
            base.Loaded(retrievals);
        }

        public int Id { get; internal set; }

        public ContentType ContentType { get; internal set; }

        public File File { get; internal set; }

        public Folder Folder { get; internal set; }

        public bool HasUniqueRoleAssignments { get; internal set; }

        public BasePermissions EffectiveBasePermissions => ParentList?.EffectiveBasePermissions ?? InMemoryFarm.CurrentUserPermissions;

        public Dictionary<string, object> FieldValues { get; } = new Dictionary<string, object>();

        public FileSystemObjectType FileSystemObjectType => Missing ? throw new ServerObjectNullReferenceException() : Folder != null ? FileSystemObjectType.Folder : FileSystemObjectType.File;

        public string DisplayName => File?.Name ?? Folder?.Name ?? this["Title"]?.ToString();

        /// <summary>The item's values in their text form.</summary>
        public FieldStringValues FieldValuesAsText
        {
            get
            {
                FieldStringValues values = new FieldStringValues(Context);
                foreach (KeyValuePair<string, object> value in FieldValues)
                {
                    values.FieldValues[value.Key] = value.Value is FieldLookupValue lookup ? lookup.LookupValue : value.Value is FieldUrlValue url ? url.Url : System.Convert.ToString(value.Value);
                }
                return values;
            }
        }

        public object this[string fieldName]
        {
            get => FieldValues.TryGetValue(fieldName, out object value) ? value : null;
            set => FieldValues[fieldName] = value;
        }

        public void Update()
        {
            if (Missing && MissingMessage != null)
            {
                InMemoryFarm.Fail(MissingMessage, "System.IO.FileNotFoundException");
            }
        }

        public void DeleteObject()
        {
            RemoveFromParent();
        }
    }

    public enum FileSystemObjectType
    {
        Invalid = -1,
        File = 0,
        Folder = 1,
        Web = 2
    }

    public class FieldStringValues : ClientObject
    {
        public FieldStringValues(ClientRuntimeContext context) : base(context)
        {
        }

        public Dictionary<string, string> FieldValues { get; } = new Dictionary<string, string>();

        public string this[string fieldName] => FieldValues.TryGetValue(fieldName, out string value) ? value : null;
    }
}
