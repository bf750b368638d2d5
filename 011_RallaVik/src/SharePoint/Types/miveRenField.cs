/*
 * Represents a field definition parsed from a Field element. It exposes the element's attributes
 * as properties and gathers nested Property name-value pairs into CustomizedProperties. When there
 * is no element, the Xml property builds a minimal Field element from the current property values
 * and then parses and caches it. ResultType and InternalName fall back to, or are checked against,
 * the stored element and its attributes.
 */
using System;
using RallaVik.DMF.Extensibility;
using System.Xml;
using System.Collections.Generic;

namespace RallaVik.SharePoint.Types
{
    [Serializable()]
    public class miveRenField : ISPField
    {
        private XmlElement _field;
        private string _resultType;
        private string _InternalName;
        public SerializableDictionary<string, string> CustomizedProperties { get; set; } = new SerializableDictionary<string, string>();
        
        public miveRenField()
        {
        }

        /// <summary>
        /// SchemaXml is set before Init, so Init keeps the caller's exact text instead of replacing
        /// it with OuterXml.
        /// </summary>
        public miveRenField(string schemaXml) : this()
        {
            SchemaXml = schemaXml;
            XmlDocument xDoc = new XmlDocument();
            xDoc.LoadXml(schemaXml);
            Init(xDoc.DocumentElement, 0);
        }

        public miveRenField(XmlElement field) : this()
        {
            Init(field, 0);
        }

        public miveRenField(XmlElement field, int serverLCID) : this()
        {
            Init(field, serverLCID);
        }

        /// <summary>
        /// The ID attribute must parse as a Guid, and a missing ID throws. A flag is true only for
        /// "true" in any case, so a missing attribute gives false. LCID comes from the attribute,
        /// otherwise from a positive serverLCID, and otherwise stays 0.
        /// </summary>
        private void Init(XmlElement field, int serverLCID)
        {
            _field = field;
            Id = new System.Guid(field.GetAttribute("ID"));
            Type = field.GetAttribute("Type");
            Name = field.GetAttribute("Name");
            DisplayName = field.GetAttribute("DisplayName");
            StaticName = field.GetAttribute("StaticName");
            Sealed = field.GetAttribute("Sealed").Equals("True", StringComparison.OrdinalIgnoreCase);
            ReadOnly = field.GetAttribute("ReadOnly").Equals("True", StringComparison.OrdinalIgnoreCase);
            Hidden = field.GetAttribute("Hidden").Equals("True", StringComparison.OrdinalIgnoreCase);
            ShowInEditForm = field.GetAttribute("ShowInEditForm").Equals("True", StringComparison.OrdinalIgnoreCase);
            IsPathRendered = field.GetAttribute("IsPathRendered").Equals("True", StringComparison.OrdinalIgnoreCase);

            if (field.HasAttribute("LCID"))
                LCID = Convert.ToInt32(field.GetAttribute("LCID"));
            else if (serverLCID > 0)
                LCID = serverLCID;

            if (field.HasAttribute("Percentage"))
                ShowAsPercentage = Convert.ToBoolean(field.GetAttribute("Percentage"));

            // The lowercase "internalname" attribute is preferred. If neither it nor Name exists,
            // InternalName becomes "", and the getter then throws.
            if (field.HasAttribute("internalname"))
                InternalName = field.GetAttribute("internalname");
            else
                InternalName = field.GetAttribute("Name");


            // The leading "//" searches the element's whole owner document, not just this element.
            // The ID must appear in braces, exactly as Guid.ToString() writes it. Only Property
            // elements with a Value child are taken, keyed by their Name text.
            foreach (XmlNode n in field.SelectNodes("//Field[@ID='{" + Id.ToString() + "}']//Property"))
            {
                if (n.SelectSingleNode("Value") != null)
                    CustomizedProperties.Add(n.SelectSingleNode("Name").InnerText, n.SelectSingleNode("Value").InnerText);
            }

            if (string.IsNullOrWhiteSpace(SchemaXml))
                SchemaXml = _field.OuterXml;
        }

        /// <summary>
        /// Returns null when no element is stored, and "" when the attribute is missing.
        /// </summary>
        public string GetProperty(string name)
        {
            if (_field == null) return null;

            return _field.GetAttribute(name);
        }

        public Guid Id { get; set; }
        public bool Indexed { get; set; }
        public string Type { get; set; }
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public string StaticName { get; set; }
        public string Format { get; set; }
        public bool Sealed { get; set; }
        public bool ReadOnly { get; set; }
        public bool Hidden { get; set; }
        public bool ShowInEditForm { get; set; }
        public bool IsPathRendered { get; set; }
        public bool ShowAsPercentage { get; set; }
        public int LCID { get; set; }
        public string SchemaXml { get; set; }

        /// <summary>
        /// A non-blank value that was set or read is cached. "Invalid" is returned without caching
        /// when there is no element or no ResultType attribute.
        /// </summary>
        public string ResultType
        {
            get
            {
                if(!string.IsNullOrWhiteSpace(_resultType))
                {
                    return _resultType;
                }

                if(_field == null)
                { return "Invalid"; }

                string s = GetProperty("ResultType");

                if(s == null || string.IsNullOrWhiteSpace(s))
                { return "Invalid"; }

                ResultType = s;

                return s;
            }
            set
            {
                _resultType = value;
            }
        }

        public string InternalName
        {
            get 
            {
                // Only the empty string throws; a null value is returned as null.
                if (_InternalName == "")
                    throw new System.NotImplementedException("Internal Name is not implemented. This version of the client requires a later version of the server for this functionality.");
                return _InternalName;
            }
            set { _InternalName = value; }
        }

        /// <summary>
        /// Non-blank SchemaXml wins. Otherwise, when no element is stored, a Field element is built
        /// from the properties, and SchemaXml and _field are both set from it. Only DisplayName is
        /// XML-escaped. Booleans are written as "True" or "False", and Percentage is written as
        /// "TRUE".
        /// </summary>
        public string Xml
        {
            get
            {
                if(!string.IsNullOrWhiteSpace(SchemaXml)) { return SchemaXml; }
                if (_field == null)
                {
                    if (string.IsNullOrWhiteSpace(SchemaXml))
                    {
                        SchemaXml = "<Field " +
                            "Type=\"" + Type + "\" " +
                            "DisplayName=\"" + System.Security.SecurityElement.Escape(DisplayName) + "\" " +
                            string.Format("ID=\"{0}\" ", Id) +
                            "StaticName=\"" + StaticName + "\" " +
                            "Name=\"" + Name + "\" " +
                            string.Format("Sealed=\"{0}\" ", Sealed) +
                            string.Format("Hidden=\"{0}\" ", Hidden) +
                            string.Format("ReadOnly=\"{0}\" ", ReadOnly) +
                            (ShowAsPercentage ? ("Percentage=\"" + ShowAsPercentage.ToString().ToUpperInvariant() + "\" ") : "") +
                            (LCID > 0 ? (string.Format("LCID=\"{0}\" ", LCID)) : "") +
                            (!string.IsNullOrWhiteSpace(ResultType) && !ResultType.Equals("Invalid", StringComparison.OrdinalIgnoreCase) ? "ResultType=\"" + ResultType + "\"" : "")
                             +
                            "/>";

                        XmlDocument _doc = new XmlDocument();
                        _doc.LoadXml(SchemaXml);
                        _field = _doc.DocumentElement;
                    }
                }
                return _field.OuterXml;
            }
        }
        Dictionary<string, string> ISPField.CustomizedProperties => CustomizedProperties;

        public bool IsShared { get; set; }
    }
}
