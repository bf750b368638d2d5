/*
 * Describes a SharePoint list filled from the list XML returned by the web service. BuildFromXml
 * reads the list attributes and derives the parent web URL from the list URL's authority and the
 * WebFullUrl attribute. It then adds one field object per Field node, using a locale id taken from
 * the caller or from the XML. The source node is kept so that field lookups by display name,
 * GetListXml and Clone can reuse it. ParentWebURL and WebUrl share one backing value.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using RallaVik.DMF.Extensibility;

namespace RallaVik.SharePoint.Types
{
    /// <summary>
    /// Represents a list in SharePoint
    /// </summary>
    public class miveRenList : ImvSpList, ISPList
    {
        /// <summary>
        /// Null only for lists built with the parameterless constructor.
        /// </summary>
        private readonly XmlNode _listXml;
        private string _webUrl = string.Empty;
        /// <summary>
        /// An empty string means unset; in that state the ListUrl getter throws.
        /// </summary>
        private string _listUrl = "";

        public string Name { get; set; }
        public Guid webID { get; set; }
        public Guid Id { get; set; }
        public string Title { get; set; }

        /// <summary>
        /// Gets the SharePoint site's url
        /// </summary>
        public string WebServerRelativeURL => "/" + new Uri(ParentWebURL).LocalPath.TrimStart('/').TrimEnd('/');

        public string ParentWebURL
        {
            get => _webUrl;
            set
            {
                // Blank or whitespace values are ignored, so once set, the web URL can't be
                // cleared through either property.
                if (!string.IsNullOrWhiteSpace(value))
                {
                    _webUrl = value;
                }
            }
        }

        public string WebUrl
        {
            get => _webUrl;
            set
            {
                if (!string.IsNullOrWhiteSpace(value))
                {
                    _webUrl = value;
                }
            }
        }

        public bool IsPictureLibrary { get; set; }
        public bool RequireCheckout { get; set; }
        public bool EnableFolderCreation { get; set; }
        public bool EnableVersioning { get; set; }
        public bool EnableModeration { get; set; }
        public bool EnableMinorVersion { get; set; }
        public miveRenFieldCollection Fields { get; set; }
        public string ItemId { get; set; }

        public string ListUrl
        {
            get
            {
                if (_listUrl == "")
                {
                    throw new InvalidOperationException("listUrl has not been set with a value.");
                }

                return _listUrl;
            }
            set => _listUrl = value;
        }

        public string DefaultViewTitle { get; set; }

        ISPFieldCollection ISPList.Fields => Fields;

        public miveRenList Clone()
        {
            // With source XML the clone is rebuilt from it, which recreates Fields, and every
            // scalar property is then copied over the rebuilt values. Without XML the clone gets
            // an empty field collection, since Fields itself isn't copied.
            var clone = _listXml != null ? new miveRenList(_listXml, _listUrl) : new miveRenList();
            clone._listUrl = _listUrl;
            clone.Name = Name;
            clone.webID = webID;
            clone.Id = Id;
            clone.Title = Title;
            clone._webUrl = _webUrl;
            clone.IsPictureLibrary = IsPictureLibrary;
            clone.RequireCheckout = RequireCheckout;
            clone.EnableFolderCreation = EnableFolderCreation;
            clone.EnableVersioning = EnableVersioning;
            clone.EnableModeration = EnableModeration;
            clone.EnableMinorVersion = EnableMinorVersion;
            clone.ItemId = ItemId;

            return clone;
        }

        public miveRenList()
        {
            Fields = new miveRenFieldCollection();
        }

        /// <summary>
        /// Passing -1 makes BuildFromXml read the locale from the XML's RegionalSettings.
        /// </summary>
        public miveRenList(XmlNode n, string listUrl) : this()
        {
            _listXml = n;
            BuildFromXml(n, listUrl, -1);
        }

        public miveRenList(string xmlListData, string listUrl, int serverLcid) : this()
        {
            var resultsXml = new XmlDocument();
            resultsXml.LoadXml(xmlListData);
            // The first child of the parsed document is taken as the list element, so an XML
            // declaration or leading comment in the text would be picked instead.
            var childNode = resultsXml.ChildNodes[0];
            _listXml = childNode ?? throw new ArgumentNullException(nameof(xmlListData));
            BuildFromXml(childNode, listUrl, serverLcid);
        }

        private void BuildFromXml(XmlNode xml, string listUrl, int webLcid)
        {
            ListUrl = listUrl;

            var attr = xml.Attributes ?? throw new ArgumentNullException(nameof(xml));
            // IsPictureLibrary is true only when ServerTemplate has at least three characters and
            // starts with '109'.
            if (attr["ServerTemplate"].Value.Length > 2)
                IsPictureLibrary = attr["ServerTemplate"].Value.Substring(0, 3) == "109";
            else
                IsPictureLibrary = false;

            // The scheme, host and port come from the list URL, and the path comes from WebFullUrl
            // trimmed of slashes: '/sites/a/' gives authority + '/sites/a'. Without WebFullUrl the
            // path is '/', so the result is the authority followed by a single '/'.
            var siteHost = new Uri(listUrl).GetLeftPart(UriPartial.Authority).TrimEnd('/');
            var webLocalPath = attr["WebFullUrl"]?.Value?.TrimEnd('/') ?? "/";

            ParentWebURL = siteHost + "/" + webLocalPath.TrimStart('/').TrimEnd('/');

            // Convert.ToBoolean accepts only true/false text, so any other value throws;
            // RequireCheckout below instead keeps false when its text doesn't parse.
            EnableFolderCreation = Convert.ToBoolean(attr["EnableFolderCreation"].Value);
            EnableMinorVersion = Convert.ToBoolean(attr["EnableMinorVersion"].Value);
            EnableVersioning = Convert.ToBoolean(attr["EnableVersioning"].Value);
            EnableModeration = Convert.ToBoolean(attr["EnableModeration"].Value);

            webID = new Guid(attr["WebId"].Value);
            Name = attr["Name"].Value;
            Id = new Guid(attr["ID"].Value);
            Title = attr["Title"].Value;

            RequireCheckout = false;
            if (bool.TryParse(attr["RequireCheckout"].Value, out bool requireCheckout))
            {
                RequireCheckout = requireCheckout;
            }

            // Without the owner document's name table no namespace manager can be built, so the
            // list is left with no fields.
            if (xml.OwnerDocument?.NameTable == null)
            {
                Logger.WriteWarning("listXml.OwnerDocument.NameTable is null. Cannot loaded Field nodes");
                return;
            }

            // get the correct web lcid
            var resultLcid = webLcid <= 0 ? GetWebLcidFromXml(xml) : webLcid;

            // Binds 'ns' to the list element's default namespace so the Field query matches
            // namespaced nodes.
            var ns = new XmlNamespaceManager(xml.OwnerDocument.NameTable);
            ns.AddNamespace("ns", xml.GetNamespaceOfPrefix(string.Empty));

            // The query starts with '//', so it searches the whole owner document of _listXml, not
            // only this element.
            using (var fieldNodes = _listXml.SelectNodes(@"//ns:Fields/ns:Field", ns))
            {
                if (fieldNodes == null) return;

                foreach (XmlElement fieldNode in fieldNodes)
                {
                    // Calculated fields get the subclass; every field receives the same resolved
                    // locale id.
                    if (fieldNode.GetAttribute("Type") == "Calculated")
                    {
                        Fields.Add(new miveRenFieldCalculated(fieldNode, resultLcid));
                    }
                    else
                    {
                        Fields.Add(new miveRenField(fieldNode, resultLcid));
                    }
                }
            }
        }

        /// <summary>
        /// Returns the text of the first Locale element under a direct RegionalSettings child. If
        /// there is none, it is zero, or parsing fails, the current culture's LCID is used instead.
        /// </summary>
        private static int GetWebLcidFromXml(XmlNode listXmlNode)
        {
            int retLcid = 0;
            try
            {
                var webNodeChildList = listXmlNode.ChildNodes;
                foreach (XmlNode childNode in webNodeChildList)
                {
                    if (childNode.Name != "RegionalSettings") continue;

                    retLcid = Convert.ToInt32(XDocument.Parse(childNode.OuterXml).Descendants().First(a => a.Name.LocalName == "Locale").Value);

                    break;
                }

                if (retLcid == 0) retLcid = CultureInfo.CurrentCulture.LCID;
            }
            catch
            {
                retLcid = CultureInfo.CurrentCulture.LCID;
            }

            return retLcid;

        }

        /// <summary>
        /// Given the display name of a field, it returns the internal name of the field. In SharePoint, field internal names are prefixed with ows_. This value is stripped for the return value.
        /// </summary>
        /// <param name="displayName">Display name of the field.</param>
        /// <returns>Internal name of the field.</returns>
        public string GetInternalFieldName(string displayName)
        {
            var ns = new XmlNamespaceManager(new NameTable());
            ns.AddNamespace("ns", _listXml.GetNamespaceOfPrefix(string.Empty));
            // Looks only at Fields/Field under the list element itself, unlike the '//' query in
            // BuildFromXml. The display name goes through ToXPathLiteral so names containing
            // quotes still form a valid expression.
            if (!(_listXml.SelectSingleNode($"ns:Fields/ns:Field[@DisplayName={ToXPathLiteral(displayName)}]/@Name", ns) is XmlAttribute sourceNameAttribute)) 
                throw new InvalidOperationException(
                    $"This list does not contain a field with a DisplayName of '{displayName}'.");

            // Adds the ows_ prefix to the Name attribute; for example, Name 'Title' returns
            // 'ows_Title'.
            return $"ows_{sourceNameAttribute.Value}";
        }

        /// <summary>
        /// Picks the quoting XPath 1.0 needs: single quotes normally, double quotes when the value
        /// has an apostrophe, and concat() when it has both. For example, O'Neil "x" becomes
        /// concat('O',"'",'Neil "x"').
        /// </summary>
        private static string ToXPathLiteral(string value)
        {
            if (value == null) return "''";
            if (!value.Contains("'")) return $"'{value}'";
            if (!value.Contains("\"")) return $"\"{value}\"";
            return "concat('" + value.Replace("'", "',\"'\",'") + "')";
        }

        /// <summary>
        /// Returns an xml snippet for a given field's Schema Xml or Xml.
        /// For non-core library fields, the schemaxml returns the value outside
        /// the <field> node--useful for SetField & AddFields requests.
        /// For core library fields, the schemaXml returns value outside the <field> node.
        /// The Xml includes the fields inside the <field> node--useful for parsing needs.
        /// </summary>
        /// <param name="internalFieldName">Internal field name</param>
        /// <returns>xml snippet of a given field's Schema xml</returns>
        public string GetFieldSchemaXml(string internalFieldName)
        {
            // Matching on internal name ignores case. SchemaXml is preferred and Xml is the
            // fallback; an empty string is returned when no field matches, both are empty, or any
            // lookup throws.
            string retValue = string.Empty;
            try
            {
                if (Fields == null || Fields.Count(f => string.Equals(f.InternalName, internalFieldName, StringComparison.OrdinalIgnoreCase)) == 0)
                {
                    retValue = string.Empty;
                }
                else if (!string.IsNullOrEmpty(Fields?.First(f => f.InternalName.Equals(internalFieldName, StringComparison.OrdinalIgnoreCase)).SchemaXml))
                {
                    retValue = Fields?.First(f => f.InternalName.Equals(internalFieldName, StringComparison.OrdinalIgnoreCase)).SchemaXml;
                }
                else if (!string.IsNullOrEmpty(Fields?.First(f => f.InternalName.Equals(internalFieldName, StringComparison.OrdinalIgnoreCase)).Xml))
                {
                    retValue = Fields?.First(f => f.InternalName.Equals(internalFieldName, StringComparison.OrdinalIgnoreCase)).Xml;
                }
            }
            catch
            {
                retValue = string.Empty;
            }

            return retValue;
        }

        public XmlNode GetListXml()
        {
            // Returns the stored node itself, which Clone and miveRenFolder.Clone use to rebuild
            // copies.
            return _listXml;
        }
    }
}
