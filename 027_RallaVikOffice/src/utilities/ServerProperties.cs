using System;
using System.Collections.Generic;
using Microsoft.Office.Core;
using System.Xml;


namespace rallavik.office.utilities
{
    /// <summary>
    /// Enumerates over a SharePoint server Custom XML collection.
    /// </summary>
    public class ServerProperties : IEnumerable<ServerProperty>
    {
        #region Constants

        public const string Error_InvalidOfficeFile = "The Office file is not a Word, Excel or PowerPoint file.";

        #endregion


        #region Variables & properties
        private readonly CustomXMLPart propertiesPart;
        /// <summary>
        /// Holds the CustomXMLPart element that represents the docuemnt properties of the document.
        /// </summary>
        public CustomXMLPart PropertiesPart
        {
            get { return propertiesPart; }
        }


        private readonly CustomXMLPart schemaPart;
        /// <summary>
        /// Holds the CustomXMLPart element that represents the schema of the document.
        /// </summary>
        public CustomXMLPart SchemaPart
        {
            get { return schemaPart; }
        }


        private readonly CustomXMLPart formsPart;
        /// <summary>
        /// Holds the CustomXMLPart element that represents the forms of the document.
        /// </summary>
        public CustomXMLPart FormsPart
        {
            get { return formsPart; }
        }


        private readonly CustomXMLPart eventsPart;
        /// <summary>
        /// Holds the CustomXMLPart element that represents the events of the document.
        /// </summary>
        public CustomXMLPart EventsPart
        {
            get { return eventsPart; }
        }


        List<ServerProperty> serverProperties = new List<ServerProperty>();
        private readonly CustomXMLParts customXmlParts;
        private const string nsProperties = "http://schemas.microsoft.com/office/2006/metadata/properties";
        private const string nsSchema = "http://schemas.microsoft.com/office/2006/metadata/contentType";
        private const string nsForms = "http://schemas.microsoft.com/sharepoint/v3/contenttype/forms";
        private const string nsEvents = "http://schemas.microsoft.com/sharepoint/events";
        #endregion

        /// <summary>
        /// Constructor for the ServerProperties class.
        /// </summary>
        /// <param name="customXmlParts">All the CustomXMLPart elements of a docuemnt.</param>
        public ServerProperties(CustomXMLParts customXmlParts)
        {
            if (customXmlParts == null)
                throw new ArgumentNullException("customXmlParts");

            this.customXmlParts = customXmlParts;
            // All four parts are looked up once, when the object is built. Parts added or deleted
            // later through the collection are not picked up again. Delete only removes the parts
            // found here.
            propertiesPart = GetCustomXmlPart(customXmlParts, nsProperties);
            schemaPart = GetCustomXmlPart(customXmlParts, nsSchema);
            formsPart = GetCustomXmlPart(customXmlParts, nsForms);
            eventsPart = GetCustomXmlPart(customXmlParts, nsEvents);

            // Properties are read only from the part found at construction. When that part is
            // missing, the list stays empty until Add is called.
            if (propertiesPart != null)
                DeserializeProperties(propertiesPart);
        }


        /// <summary>
        /// Adds the server property XML to a document and returns it as a Custom Xml Part.
        /// </summary>
        /// <param name="xml">The XML containing the SharePoint properties.</param>
        /// <returns>A Custom Xml Part object.</returns>
        /// <remarks>
        /// The properties should be from SP.Properties namespace.
        /// </remarks>
        public CustomXMLPart Add(string xml)
        {
            return this.Add(xml, null);
        }


        /// <summary>
        /// Adds the server property XML to a document and returns it as a Custom Xml Part.
        /// </summary>
        /// <param name="xml">The XML containing the SharePoint properties.</param>
        /// <param name="schema">The schema XML content.</param>
        /// <returns>A Custom Xml Part object.</returns>
        /// <remarks>
        /// The properties should be from SP.Properties namespace.
        /// </remarks>
        public CustomXMLPart Add(string xml, string schema)
        {
            // The schema part is added before the properties part. Its return value is not kept,
            // and it is not parsed for properties.
            if (!string.IsNullOrEmpty(schema))
                customXmlParts.Add(schema, System.Type.Missing);

            // Whitespace is stripped before the XML is stored, so indentation and line breaks in
            // the source do not end up in the part. XML that is not well formed throws here, and
            // nothing is added.
            CustomXMLPart addedPart = customXmlParts.Add(RemoveWhiteSpace(xml), System.Type.Missing);

            // Properties from the new part are appended to the existing list and are not merged
            // with it. Adding a part whose names are already present gives duplicates; Exists and
            // the indexer then find only the earlier one.
            if (addedPart != null)
                DeserializeProperties(addedPart);

            return addedPart;
        }


        /// <summary>
        /// Removes all SharePoint custom XML.
        /// </summary>
        public void Delete()
        {
            // The parts are deleted but the fields keep their references, so calling Delete twice
            // works on parts that are already deleted.
            if (schemaPart != null)
                schemaPart.Delete();

            if (formsPart != null)
                formsPart.Delete();

            if (eventsPart != null)
                eventsPart.Delete();

            if (propertiesPart != null)
            {
                propertiesPart.Delete();
                // The cached list is cleared only when a properties part existed. Properties added
                // later through Add stay cached if there was no such part.
                serverProperties = new List<ServerProperty>();
            }
        }


        /// <summary>
        /// Checks whether a property with a given name exists.
        /// </summary>
        /// <param name="Name">The name of the property.</param>
        /// <returns>True if the property exists, otherwise false.</returns>
        public bool Exists(string Name)
        {
            // Look in all the server properties.
            foreach (ServerProperty property in serverProperties)
            {
                // See if they match.
                if (property.Name == Name)
                    return true;
            }

            // Matches on the decoded Name, not on InternalName.
            return false;
        }


        /// <summary>
        /// Gets the number of server properties.
        /// </summary>
        public int Count
        {
            get { return this.serverProperties.Count; }
        }


        /// <summary>
        /// Gets a ServerProperty element by name.
        /// </summary>
        public ServerProperty this[string Name]
        {
            // Names are compared case-sensitively, and the first match wins. Returns null rather
            // than throwing when no property has the name.
            get
            {
                // Look in all the server properties.
                foreach (ServerProperty property in serverProperties)
                {
                    // See if they match.
                    if (property.Name == Name)
                        return property;
                }

                return null;
            }
        }


        #region IEnumerable Members

        /// <summary>
        /// Gets the enumerator for this object.
        /// </summary>
        public IEnumerator<ServerProperty> GetEnumerator()
        {
            foreach (ServerProperty sp in serverProperties)
            {
                yield return sp;
            }
        }


        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            foreach (ServerProperty sp in serverProperties)
            {
                yield return sp;
            }
        }
        #endregion

        /// <summary>
        /// Removes white space from the source xml string.
        /// This will ensure that white space such as line breaks don't get 
        /// added  to the xml part unnecessarily.
        /// </summary>
        /// <param name="xml">XML string to clean.</param>
        /// <returns>Clean XML string with no extraneous white space.</returns>
        private static string RemoveWhiteSpace(string xml)
        {
            // With PreserveWhitespace off, text nodes made only of whitespace are dropped.
            // Whitespace inside element text is kept.
            XmlDocument doc = new XmlDocument { PreserveWhitespace = false };

            // load the xml from the blob
            doc.LoadXml(xml);

            return doc.OuterXml;
        }


        /// <summary>
        /// Deserializes the properties of the document.
        /// </summary>
        /// <param name="customXmlPart">The CustomXMLPart representing the document properties.</param>
        private void DeserializeProperties(CustomXMLPart customXmlPart)
        {
            // Load the XML document.
            XmlDocument doc = new XmlDocument();
            // Only the first child of the root element is read, and its children are taken as the
            // property elements. A root with no children gives an empty list. The foreach casts
            // each child to XmlElement, so a text or comment node at that level throws.
            doc.LoadXml(customXmlPart.DocumentElement.XML);

            // Check whether there are any nodes.
            if (doc.DocumentElement.ChildNodes[0] != null)
            {
                // Enumerate over all the nodesd in the XML.
                foreach (XmlElement element in doc.DocumentElement.ChildNodes[0].ChildNodes)
                {
                    // See if this is a URL property.
                    if (ServerProperty_Url.IsType(element))
                        this.serverProperties.Add(new ServerProperty_Url(element));
                    // See if this is a Person or Group property.
                    else if (ServerProperty_User.IsType(element))
                        this.serverProperties.Add(new ServerProperty_User(element));
                    // This is a simple string property.
                    else
                        this.serverProperties.Add(new ServerProperty(element));
                }
            }
        }


        /// <summary>
        /// Gets a CustomXMLPart element based on the namespace.
        /// </summary>
        /// <param name="customXMLParts">The CustomXMLParts collection to look in.</param>
        /// <param name="ns">The XML namespace to look for.</param>
        /// <returns>The CustomXMLPart element of the namespace, or null if it cannot be found.</returns>
        private static CustomXMLPart GetCustomXmlPart(CustomXMLParts customXMLParts, string ns)
        {
            CustomXMLParts parts = customXMLParts.SelectByNamespace(ns);
            // SelectByNamespace returns a one-based collection, so parts[1] is the first part
            // found. When several parts share the namespace, only that first one is used.
            return (parts != null && parts.Count > 0) ? parts[1] : null;
        }
    }
}
