// Stand-in for Microsoft.Office.Core.DocumentProperties / DocumentProperty / MsoDocProperties (Office interop, not served here).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    public enum MsoDocProperties
    {
        msoPropertyTypeNumber = 1,
        msoPropertyTypeBoolean = 2,
        msoPropertyTypeDate = 3,
        msoPropertyTypeString = 4,
        msoPropertyTypeFloat = 5
    }

    public interface DocumentProperty
    {
        object Value { get; set; }
        MsoDocProperties Type { get; }
        void Delete();
    }

    public interface DocumentProperties : IEnumerable
    {
        DocumentProperty this[object Index] { get; }
        DocumentProperty Add(string Name, bool LinkToContent, object Type, object Value, object LinkSource);
    }

    /// <summary>In memory: a document's named properties.</summary>
    public class DocumentPropertiesClass : DocumentProperties
    {
        private readonly List<DocumentPropertyClass> _items = new List<DocumentPropertyClass>();

        /// <summary>By name (case-insensitive) or by one-based position; like Office, an unknown index fails.</summary>
        public DocumentProperty this[object Index]
        {
            get
            {
                var found = Index is int i
                    ? (i >= 1 && i <= _items.Count ? _items[i - 1] : null)
                    : _items.Find(p => string.Equals(p.Name, Convert.ToString(Index), StringComparison.OrdinalIgnoreCase));
                return found ?? throw new COMException("Invalid procedure call or argument.", unchecked((int)0x80070057));
            }
        }

        public DocumentProperty Add(string Name, bool LinkToContent, object Type, object Value, object LinkSource)
        {
            if (_items.Exists(p => string.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase)))
                throw new COMException("A property with this name already exists.", unchecked((int)0x80004005));
            var property = new DocumentPropertyClass(this, Name, (MsoDocProperties)Type, Value);
            _items.Add(property);
            return property;
        }

        internal void Remove(DocumentPropertyClass property) => _items.Remove(property);

        internal void Clear() => _items.Clear();

        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public class DocumentPropertyClass : DocumentProperty
    {
        private readonly DocumentPropertiesClass _owner;

        internal DocumentPropertyClass(DocumentPropertiesClass owner, string name, MsoDocProperties type, object value)
        {
            _owner = owner;
            Name = name;
            Type = type;
            Value = value;
        }

        public string Name { get; }
        public object Value { get; set; }
        public MsoDocProperties Type { get; }
        public void Delete() => _owner.Remove(this);
    }
}
