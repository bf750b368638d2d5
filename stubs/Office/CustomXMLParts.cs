// Stand-in for Microsoft.Office.Core.CustomXMLParts / CustomXMLPart / CustomXMLNode (Office interop, not served here).
using System.Collections;
using System.Collections.Generic;
using System.Xml;

namespace Microsoft.Office.Core
{
    public interface CustomXMLNode
    {
        string XML { get; }
    }

    public interface CustomXMLPart
    {
        CustomXMLNode DocumentElement { get; }
        void Delete();
    }

    public interface CustomXMLParts : IEnumerable
    {
        int Count { get; }
        CustomXMLPart this[object Index] { get; }
        CustomXMLPart Add(string XML, object SchemaCollection);
        CustomXMLParts SelectByNamespace(string NamespaceURI);
    }

    /// <summary>In memory: a document's custom XML parts (one-based, as in Office).</summary>
    public class CustomXMLPartsClass : CustomXMLParts
    {
        private readonly List<CustomXMLPartClass> _parts;

        public CustomXMLPartsClass() : this(new List<CustomXMLPartClass>()) { }

        private CustomXMLPartsClass(List<CustomXMLPartClass> parts) => _parts = parts;

        public int Count => _parts.Count;

        public CustomXMLPart this[object Index] => _parts[(int)Index - 1];

        /// <summary>XML that is not well formed fails, as in Office.</summary>
        public CustomXMLPart Add(string XML, object SchemaCollection)
        {
            var document = new XmlDocument();
            document.LoadXml(XML);
            var part = new CustomXMLPartClass(this, document);
            _parts.Add(part);
            return part;
        }

        /// <summary>A new collection of the parts whose root element is in the namespace.</summary>
        public CustomXMLParts SelectByNamespace(string NamespaceURI) =>
            new CustomXMLPartsClass(_parts.FindAll(p => p.NamespaceURI == NamespaceURI));

        internal void Remove(CustomXMLPartClass part) => _parts.Remove(part);

        internal void Clear() => _parts.Clear();

        public IEnumerator GetEnumerator() => _parts.GetEnumerator();
    }

    /// <summary>A part is its own document element here: both give the root element's XML.</summary>
    public class CustomXMLPartClass : CustomXMLPart, CustomXMLNode
    {
        private readonly CustomXMLPartsClass _owner;
        private readonly XmlDocument _document;

        internal CustomXMLPartClass(CustomXMLPartsClass owner, XmlDocument document)
        {
            _owner = owner;
            _document = document;
        }

        public string NamespaceURI => _document.DocumentElement.NamespaceURI;
        public CustomXMLNode DocumentElement => this;
        public string XML => _document.DocumentElement.OuterXml;
        public void Delete() => _owner.Remove(this);
    }
}
