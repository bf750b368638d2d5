// Stand-in for Aspose.Words.Properties.CustomDocumentProperties (Aspose.Words is not to be used).
using System.Collections.Generic;

namespace Aspose.Words.Properties
{
    public class CustomDocumentProperties
    {
        private readonly Dictionary<string, DocumentProperty> _items = new Dictionary<string, DocumentProperty>(System.StringComparer.OrdinalIgnoreCase);

        /// <summary>The named property, or null when the document has none of that name.</summary>
        public DocumentProperty this[string name] => _items.TryGetValue(name, out var p) ? p : null;

        public DocumentProperty Add(string name, string value) => _items[name] = new DocumentProperty(name, value);
    }
}
