/*
 * Models a content type parsed from its schema XML. It holds the name, ID, version, description
 * and an indexed list of Field objects, and it can hold the list it belongs to and a site. Every
 * constructor strips the default SOAP namespace declaration first, so the unprefixed XPath queries
 * match. The parsed document is cached lazily behind XmlDoc. CreateDictionaryOfContentTypes builds
 * many instances from one response. Clone rebuilds an instance from its XML and then deep-copies
 * the site, the list and the fields. Dispose only drops the cached XML objects.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.Serialization;
using System.Xml;
using RallaVik.DMF.Extensibility;

namespace RallaVik.SharePoint.Types
{
    /// <summary>
    /// Only the members marked DataMember are serialized. The cached XmlDocument and node list are
    /// not, so after deserialization XmlDoc re-parses the stored xml on first use.
    /// </summary>
    [DataContract]
    public class miveRenContentType : ISPContentType, INotifyPropertyChanged, IDisposable
    {
        [DataMember] public miveRenSite site; 

        protected XmlNodeList fieldsNodes;
        private XmlDocument xmlDoc;
        [DataMember] private readonly string xml;
        [DataMember] private string id = "";
        [DataMember] private string _Name;
        [DataMember] private string _Version;
        [DataMember] private string _Description;
        /// <summary>
        /// Field.Index records each field's position in document order, starting at 0.
        /// </summary>
        [DataMember] private List<Field> fields = new List<Field>();

        public void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Each contenttype element's second child node must hold the schema as text. Choice fields
        /// without FillInChoice get FillInChoice="FALSE" before parsing. When Ids repeat, the first
        /// content type is kept and later ones are dropped.
        /// </summary>
        public static Dictionary<string, miveRenContentType> CreateDictionaryOfContentTypes(string contenttypesxml, ImvSpList list, miveRenSite site)
        {
            var dic = new Dictionary<string, miveRenContentType>();
            var contenttypesdoc = new XmlDocument();
            contenttypesdoc.LoadXml(contenttypesxml);

            foreach (XmlNode n in contenttypesdoc.SelectNodes("//contenttype"))
            {
                // If a contenttype has fewer than two child nodes, the indexer yields null and
                // reading InnerText throws.
                string schema = n.ChildNodes[1].InnerText;
                // reset string value to xml
                var fixedSchema = new XmlDocument();
                fixedSchema.LoadXml(schema);

                foreach (XmlNode fieldNode in fixedSchema.SelectNodes("//Field[@Type='Choice']"))
                {
                    if (fieldNode.Attributes.GetNamedItem("FillInChoice") == null)
                    {
                        var att = fixedSchema.CreateAttribute("FillInChoice");
                        att.Value = "FALSE";
                        fieldNode.Attributes.Append(att);
                    }
                }
                schema = fixedSchema.OuterXml;

                var ct = new miveRenContentType(schema, list, site);
                if (!dic.ContainsKey(ct.Id))
                    dic.Add(ct.Id, ct);
            }

            return dic;
        }

        /// <summary>
        /// The document is parsed on first access and reused. Dispose clears it, after which the
        /// next access parses it again.
        /// </summary>
        protected XmlDocument XmlDoc
        {
            get
            {
                if (xmlDoc == null)
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml(XML);
                }
                return xmlDoc;
            }
        }

        public string XML
        {
            get { return xml; }
        }

        /// <summary>
        /// The constructor re-parses the fields, but that list is then replaced by clones bound to
        /// the new instance. A folder is tested before a list. Any other list type is shared by
        /// reference, not copied.
        /// </summary>
        public miveRenContentType Clone()
        {
            miveRenSite site_clone;
            site_clone = site.Clone();
            miveRenContentType clone = new miveRenContentType(XML, site_clone)
            {
                _Name = _Name,
                _Version = _Version,
                _Description = _Description
            };

            miveRenFolder cloneableFolder = List as miveRenFolder;
            if (cloneableFolder != null)
                clone.List = cloneableFolder.Clone();
            else
            {
                miveRenList svm = List as miveRenList;
                if (svm != null)
                    clone.List = svm.Clone();
                else
                    clone.List = List;
            }
            clone.fields = new List<Field>();
            fields.ForEach(x => { clone.fields.Add(x.Clone(clone)); });
            return clone;
        }

        public miveRenContentType(XmlNode node, string listSchemaXml, Uri siteUri, string rootFolderServerRelativeUrl)
            : this(node, siteUri)
        {
            string siteUrl = siteUri.GetLeftPart(UriPartial.Authority).TrimEnd('/') + "/" + rootFolderServerRelativeUrl.TrimStart('/').TrimEnd('/');
            List = new miveRenList(listSchemaXml, siteUrl, -1);
        }

        public miveRenContentType(XmlNode node, Uri siteuri)
            : this(node.OuterXml, siteuri)
        { }

        public miveRenContentType(string xml, Uri siteuri)
        {
            site = new miveRenSite(siteuri);
            // Without this declaration the elements sit in the SOAP namespace, and
            // "/ContentType/Fields/Field" would match nothing.
            this.xml = xml.Replace("xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\"", "");
            Name = XmlDoc.DocumentElement.GetAttribute("Name");
            id = XmlDoc.DocumentElement.GetAttribute("ID");
            Version = XmlDoc.DocumentElement.GetAttribute("Version");
            Description = XmlDoc.DocumentElement.GetAttribute("Description");

            fieldsNodes = XmlDoc.SelectNodes("/ContentType/Fields/Field");
            int i = 0;
            foreach (XmlNode n in fieldsNodes)
            {
                var f = new Field(n, this);
                f.Index = i++;
                fields.Add(f);
            }
        }

        public miveRenContentType(XmlNode node, ImvSpList list, miveRenSite site)
           : this(node, site)
        {
            List = list;
        }

        public miveRenContentType(string xml, ImvSpList list, miveRenSite site)
            : this(xml, site)
        {
            List = list;
        }

        public miveRenContentType(XmlNode node, miveRenSite site)
            : this(node.OuterXml, site)
        { }

        /// <summary>
        /// This constructor builds the same state as the Uri-based one, but it keeps the given site
        /// object instead of creating one.
        /// </summary>
        public miveRenContentType(string xml, miveRenSite site)
        {
            this.site = site;
            this.xml = xml.Replace("xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\"", "");
            XmlDoc.LoadXml(this.xml);
            Name = XmlDoc.DocumentElement.GetAttribute("Name");
            this.id = XmlDoc.DocumentElement.GetAttribute("ID");
            Version = XmlDoc.DocumentElement.GetAttribute("Version");
            Description = XmlDoc.DocumentElement.GetAttribute("Description");

            fieldsNodes = XmlDoc.SelectNodes("/ContentType/Fields/Field");
            int i = 0;
            foreach (XmlNode n in fieldsNodes)
            {
                var f = new Field(n, this);
                f.Index = i++;
                fields.Add(f);
            }
        }

        miveRenContentType() { }

        /// <summary>
        /// Matching is by exact DisplayName and only the first matching field is changed. Unknown
        /// names are ignored, and a later pair with the same name overwrites an earlier one.
        /// </summary>
        public void MergeFolderDefaults(IEnumerable<KeyValuePair<string, string>> fieldDefaults)
        {
            foreach (var kvp in fieldDefaults)
            {
                var fieldName = kvp.Key;
                var fieldValue = kvp.Value;
                Field field = fields.Find(delegate (Field x) { return x.DisplayName == fieldName; });
                if (field != null)
                    field.DefaultValue = fieldValue;
            }
        }

        [DataMember]
        public ImvSpList List { get; set; }
        [IgnoreDataMember]
        ISPList ISPContentType.List => List;

        /// <summary>
        /// Each of the three setters raises PropertyChanged on every assignment, even when the
        /// value does not change.
        /// </summary>
        public string Name
        {
            get { return _Name; }
            set { _Name = value; NotifyPropertyChanged("Name"); }
        }

        public string Version
        {
            get { return _Version; }
            set { _Version = value; NotifyPropertyChanged("Version"); }
        }

        public string Description
        {
            get { return _Description; }
            set { _Description = value; NotifyPropertyChanged("Description"); }
        }

        public string Id
        {
            get
            {
                return id;
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public List<Field> Fields { get { return fields; } }

        [IgnoreDataMember]
        IEnumerable<ISPField> ISPContentType.Fields => Fields;
        /// <summary>
        /// Clears the cached node list and document. The fields, list, site and stored XML text
        /// stay usable.
        /// </summary>
        public void Dispose()
        {
            try
            {
                if (fieldsNodes != null)
                {
                    fieldsNodes = null;
                }
            }
            catch { }
            try
            {
                if (xmlDoc != null)
                {
                    xmlDoc = null;
                }
            }
            catch { }

        }
    }
}
