/*
 * Reads a summary of content types from a SOAP ContentTypes response. For each ContentType child,
 * the collection creates an info object that records its scope, name, ID and description. Each
 * info object keeps a reference back to the collection that created it.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace RallaVik.SharePoint.Types
{
    public class miveRenContentTypeInfo
    {
        private miveRenContentTypeInfoCollection collection;
        private string scope;
        private string name;
        private string id;
        public string description;

        /// <summary>
        /// Guid.ToString() gives the hyphenated form with no braces.
        /// </summary>
        public miveRenContentTypeInfo(string scope, string name, Guid id, string description, miveRenContentTypeInfoCollection collection)
        {
            this.collection = collection;
            this.scope = scope;
            this.name = name;
            this.id = id.ToString();
            this.description = description;
        }

        /// <summary>
        /// The node is copied into its own document so that the rooted XPath queries apply to the
        /// node itself. The "ns" prefix is bound because the elements are in the SOAP namespace.
        /// </summary>
        public miveRenContentTypeInfo(XmlNode n, miveRenContentTypeInfoCollection collection)
        {
            this.collection = collection;
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(n.OuterXml);
            XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("ns", "http://schemas.microsoft.com/sharepoint/soap/");

            // Scope, Name, ID and Description must all be present. A missing attribute makes
            // SelectSingleNode return null, and reading Value then throws.
            scope = doc.SelectSingleNode("/ns:ContentType/@Scope", ns).Value;
            name = doc.SelectSingleNode("//ns:ContentType/@Name", ns).Value;
            id = doc.SelectSingleNode("//ns:ContentType/@ID", ns).Value;
            description = doc.SelectSingleNode("//ns:ContentType/@Description", ns).Value;
            // This re-reads Scope with a descendant query. It only replaces the value when a node
            // is found.
            var scopeNode = doc.SelectSingleNode("//ns:ContentType/@Scope", ns);
            if (scopeNode != null)
            {
                scope = scopeNode.Value;
            }
        }

        public miveRenContentTypeInfoCollection Collection
        {
            get
            {
                return collection;
            }
        }

        public string Scope
        {
            get
            {
                return scope;
            }
        }

        public string Name
        {
            get
            {
                return name;
            }
            set
            {
                name = value;
            }
        }

        public string Id
        {
            get
            {
                return id;
            }
            set
            {
                id = value;
            }
        }

    }


    /// <summary>
    /// Holds the content type summaries, built either from an existing list or from a ContentTypes
    /// XML node.
    /// </summary>
    public class miveRenContentTypeInfoCollection
    {
        private List<miveRenContentTypeInfo> contentTypeInfos = new List<miveRenContentTypeInfo>();

        /// <summary>
        /// The items are copied into the internal list, so later changes to the caller's list do
        /// not affect it. Each item's Collection still points to whatever it was created with.
        /// </summary>
        public miveRenContentTypeInfoCollection(List<miveRenContentTypeInfo> collection)
        {
            this.contentTypeInfos.AddRange(collection);
        }

        public miveRenContentTypeInfoCollection(XmlNode n)
        {
            var doc = new XmlDocument();
            doc.LoadXml(n.OuterXml);
            XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable); 
            ns.AddNamespace("ns", "http://schemas.microsoft.com/sharepoint/soap/"); 

            // Only ContentType elements directly under a ContentTypes root in the SOAP namespace
            // are read.
            foreach (XmlNode ctNode in doc.SelectNodes("/ns:ContentTypes/ns:ContentType", ns))
            {
                AddContentType(ctNode);
            }
        }

        private void AddContentType(XmlNode n)
        {
            miveRenContentTypeInfo ctInfo = new miveRenContentTypeInfo(n, this);
            contentTypeInfos.Add(ctInfo);
        }

        /// <summary>
        /// The setter replaces the whole list. Existing items keep their Collection reference to
        /// this instance.
        /// </summary>
        public List<miveRenContentTypeInfo> Items
        {
            get
            {
                return contentTypeInfos;
            }
            set
            {
                contentTypeInfos = value;
            }
        }

    }



}
