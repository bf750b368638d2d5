// Stand-in for Microsoft.SharePoint.Client.PropertyValues (SharePoint CSOM, not served here).
using System.Collections.Generic;

namespace Microsoft.SharePoint.Client
{
    public class PropertyValues : ClientObject
    {
        public PropertyValues(ClientRuntimeContext context) : base(context)
        {
        }

        public Dictionary<string, object> FieldValues { get; } = new Dictionary<string, object>();

        public object this[string propertyName]
        {
            get => FieldValues.TryGetValue(propertyName, out object value) ? value : null;
            set => FieldValues[propertyName] = value;
        }
    }
}
