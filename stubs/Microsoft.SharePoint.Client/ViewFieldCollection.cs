// Stand-in for Microsoft.SharePoint.Client.ViewFieldCollection (SharePoint CSOM, not served here).
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.SharePoint.Client
{
    public class ViewFieldCollection : ClientObject, IEnumerable<string>
    {
        private readonly List<string> _names = new List<string>();

        public ViewFieldCollection(ClientRuntimeContext context) : base(context)
        {
        }

        public int Count => _names.Count;

        public string SchemaXml => string.Concat(_names.ConvertAll(name => "<FieldRef Name=\"" + name + "\" />"));

        public void Add(string strField)
        {
            if (!_names.Contains(strField))
            {
                _names.Add(strField);
            }
        }

        public void RemoveAll() => _names.Clear();

        public IEnumerator<string> GetEnumerator() => _names.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => _names.GetEnumerator();
    }
}
