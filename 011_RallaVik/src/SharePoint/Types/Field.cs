using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml;
using System.Xml.Linq;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Profiling;

namespace RallaVik.SharePoint.Types
{
    /// <summary>
    /// A field of a content type, read from its &lt;Field .../&gt; schema element: the attributes
    /// (Properties), the CHOICES, the Default and the Customization properties. The content type is
    /// not serialized; a deserialized field has no ContentType.
    /// </summary>
    [DataContract]
    public class Field : ISPField
    {
        [DataMember] private string _xml;
        [DataMember] private string _baseType;

        /// <summary>SharePoint's own (system) columns that every list holds, by field id (SPBuiltInFieldId).</summary>
        private static readonly System.Collections.Generic.HashSet<string> s_sharePointInternalFieldIds = new System.Collections.Generic.HashSet<string>(System.StringComparer.OrdinalIgnoreCase)
        {
            "1d22ea11-1e32-424e-89ab-9fedbadb6ce1", // ID
            "8c06beca-0777-48f7-91c7-6da68bc07b69", // Created
            "28cf69c5-fa48-462a-b5cd-27b6f9d2bd5f", // Modified
            "1df5e554-ec7e-46a6-901d-d85a3881cb18", // Author
            "d31655d1-1d5b-4511-95a1-7a09e9b75bf2", // Editor
            "c042a256-787d-4a6f-8a8a-cf6ab767f12d", // ContentType
            "8553196d-ec8d-4564-9861-3dbe931050c8", // FileLeafRef
            "94f89715-e097-4e8b-ba79-ea02aa8b7adb", // FileRef
            "5cc6dc79-3710-4374-b433-61cb4a686c12", // LinkFilename
        };

        /// <summary>True for SharePoint's own system columns (created, modified, …), false for the list's user columns.</summary>
        public static bool IsSharePointInternalField(string fieldId) =>
            fieldId != null && s_sharePointInternalFieldIds.Contains(fieldId.Trim('{', '}'));

        public Field()
        {
        }

        public Field(XmlNode node, miveRenContentType contentType)
            : this(node?.OuterXml, contentType)
        {
        }

        public Field(string xml, miveRenContentType contentType = null)
        {
            ContentType = contentType;
            _xml = xml;
            if (string.IsNullOrEmpty(xml)) return;

            var element = XElement.Parse(xml);
            foreach (var attribute in element.Attributes().Where(a => !a.IsNamespaceDeclaration))
                Properties[attribute.Name.LocalName] = attribute.Value;

            Id = Guid.TryParse(GetProperty("ID"), out var id) ? id : Guid.Empty;
            Type = GetProperty("Type");
            Name = GetProperty("Name");
            InternalName = Name;
            StaticName = GetProperty("StaticName");
            DisplayName = GetProperty("DisplayName");
            Description = GetProperty("Description");
            Format = GetProperty("Format");
            SourceID = GetProperty("SourceID");
            Hidden = IsTrue("Hidden");
            ReadOnly = IsTrue("ReadOnly");
            Sealed = IsTrue("Sealed");
            Required = IsTrue("Required");
            EnforceUniqueValues = IsTrue("EnforceUniqueValues");
            // SharePoint shows a field in the edit form unless the schema says otherwise.
            ShowInEditForm = !"FALSE".Equals(GetProperty("ShowInEditForm"), StringComparison.OrdinalIgnoreCase);
            LCID = int.TryParse(GetProperty("LCID"), out var lcid) ? lcid : contentType?.site?.LocaleID ?? 0;
            // The custom field pack's lookups (ActiveLookup, CascadingLookup, FilteredLookup and their
            // Multi forms) are edited as plain lookups.
            if (IsCustomFieldPackType)
                BaseType = Type.EndsWith("Multi") ? "LookupMulti" : "Lookup";

            DefaultValue = Children(element, "Default").FirstOrDefault()?.Value;
            foreach (var choice in Children(element, "CHOICES").SelectMany(c => Children(c, "CHOICE")))
                Choices.Add(new Choice(choice.Value, choice.Value));
            foreach (var property in element.Descendants().Where(e => e.Name.LocalName == "Property"))
            {
                var name = Children(property, "Name").FirstOrDefault()?.Value;
                var value = Children(property, "Value").FirstOrDefault();
                if (name != null && value != null)
                    CustomizedProperties[name] = value.Value;
            }

            // A document set content type lists its shared fields as <SharedField id="..."/>.
            IsShared = Id != Guid.Empty && contentType?.XML != null && contentType.XML.Contains("SharedField") &&
                       XDocument.Parse(contentType.XML).Descendants().Any(e => e.Name.LocalName == "SharedField" &&
                           Guid.TryParse((string)e.Attribute("id"), out var sharedId) && sharedId == Id);
        }

        private static IEnumerable<XElement> Children(XElement element, string localName)
        {
            return element.Elements().Where(e => e.Name.LocalName == localName);
        }

        private bool IsTrue(string attribute)
        {
            return "TRUE".Equals(GetProperty(attribute), StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// The value of an attribute of the Field element, "" when it has none.
        /// </summary>
        public string GetProperty(string name)
        {
            return Properties.TryGetValue(name, out var value) ? value : string.Empty;
        }

        public miveRenContentType ContentType { get; set; }

        [DataMember] public Guid Id { get; set; }
        [DataMember] public string Type { get; set; }

        /// <summary>
        /// The type whose editing rules apply; the field's own Type unless set otherwise.
        /// </summary>
        public string BaseType
        {
            get => _baseType ?? Type;
            set => _baseType = value;
        }

        [DataMember] public string Name { get; set; }
        [DataMember] public string InternalName { get; set; }
        public string InternalNameReformatted => "ows_" + InternalName;
        [DataMember] public string StaticName { get; set; }
        [DataMember] public string DisplayName { get; set; }
        [DataMember] public string Description { get; set; }
        [DataMember] public string Format { get; set; }
        [DataMember] public string SourceID { get; set; }
        [DataMember] public string DefaultValue { get; set; }
        [DataMember] public int LCID { get; set; }
        [DataMember] public int Index { get; set; }
        [DataMember] public bool Hidden { get; set; }
        [DataMember] public bool ReadOnly { get; set; }
        [DataMember] public bool Sealed { get; set; }
        [DataMember] public bool Required { get; set; }
        [DataMember] public bool EnforceUniqueValues { get; set; }
        [DataMember] public bool ShowInEditForm { get; set; }
        [DataMember] public bool IsShared { get; set; }
        [DataMember] public List<Choice> Choices { get; private set; } = new List<Choice>();

        /// <summary>
        /// The attributes of the Field element by name.
        /// </summary>
        [DataMember] public Dictionary<string, string> Properties { get; private set; } = new Dictionary<string, string>();

        /// <summary>
        /// The Customization properties (Name/Value pairs), such as a taxonomy field's TextField.
        /// </summary>
        [DataMember] public Dictionary<string, string> CustomizedProperties { get; private set; } = new Dictionary<string, string>();

        public string Xml => _xml;

        public bool IsLookupBaseType => BaseType == "Lookup";
        public bool IsLookupMultiBaseType => BaseType == "LookupMulti";
        public bool IsCalculated => Type == "Calculated";

        /// <summary>The UDN add-in's document number column (field type "UDN"), which only that add-in writes.</summary>
        public bool IsUDN => Type == "UDN";

        /// <summary>
        /// The lookup's source (List, WebId, ShowField attributes) and its choices; for the custom
        /// field pack's lookups also their settings.
        /// </summary>
        public LookupInfo Lookup => new LookupInfo
        {
            List = GetProperty("List"),
            WebId = GetProperty("WebId"),
            ShowField = GetProperty("ShowField"),
            Choices = Choices,
            CustomFieldPack = !IsCustomFieldPackType ? null : new CustomFieldPackInfo
            {
                IsActiveLookup = Type.StartsWith("ActiveLookup"),
                IsCascadingLookup = Type.StartsWith("CascadingLookup"),
                LookupListHasActiveField = "TRUE".Equals(GetCustomizedProperty("LookupListHasActiveField"), StringComparison.OrdinalIgnoreCase),
                CascadeParentField = GetCustomizedProperty("CascadeParentField"),
                CascadeFilterField = GetCustomizedProperty("CascadeFilterField")
            }
        };

        private bool IsCustomFieldPackType => Type != null && Type != "Lookup" && Type != "LookupMulti" &&
                                              (Type.EndsWith("Lookup") || Type.EndsWith("LookupMulti"));

        private string GetCustomizedProperty(string name)
        {
            return CustomizedProperties.TryGetValue(name, out var value) ? value : string.Empty;
        }

        /// <summary>
        /// DMF's own columns, named with its "mv" prefix (mvOriginal_x0020_FileName, mvAuthor, ...).
        /// </summary>
        public static bool IsDMFCustomField(string internalName)
        {
            return internalName != null && internalName.StartsWith("mv", StringComparison.Ordinal);
        }

        private static readonly HashSet<string> s_dmfReservedFields = new HashSet<string>
        {
            "Attach_x0020_Count", "Attachment_x0020_Names", "BCC", "CC", "SentOn", "ConversationTopic", "Importance",
            "MessageID", "ReceivedTime", "From", "Sensitivity", "To", "Original_x0020_Created", "Original_x0020_Modified",
            "Original_x0020_FileName"
        };

        /// <summary>
        /// The columns DMF fills from an e-mail's properties when it is filed.
        /// </summary>
        public static bool IsDMFReservedField(string internalName)
        {
            return internalName != null && s_dmfReservedFields.Contains(internalName);
        }

        /// <summary>
        /// True for the columns DMF fills itself, which are never prompted for.
        /// </summary>
        public bool IsDmfReservedProperty => IsDMFCustomField(InternalName) || IsDMFReservedField(InternalName);

        public ChoiceInfo ChoiceInfo1 => new ChoiceInfo { FillInChoice = IsTrue("FillInChoice") };
        public Number Number1 => new Number { IsPercentage = IsTrue("Percentage") };

        public BdcInfo Bdc => new BdcInfo
        {
            BdcField = GetProperty("BdcField"),
            SecondaryFieldBdcNames = GetProperty("SecondaryFieldBdcNames"),
            SecondaryFieldWssNames = GetProperty("SecondaryFieldWssNames")
        };

        /// <summary>
        /// Null unless the field is a taxonomy field.
        /// </summary>
        public TaxonomyInfo taxonomy => Type == null || !Type.StartsWith("TaxonomyFieldType") ? null : new TaxonomyInfo
        {
            IsKeyword = CustomizedProperties.TryGetValue("IsKeyword", out var keyword) && "TRUE".Equals(keyword, StringComparison.OrdinalIgnoreCase),
            TextFieldId = CustomizedProperties.TryGetValue("TextField", out var text) && Guid.TryParse(text, out var textId) ? textId : Guid.Empty
        };

        /// <summary>
        /// True for the hidden note field that holds the values of a taxonomy field of the same
        /// content type.
        /// </summary>
        public bool IsTaxonomyBackingField()
        {
            return ContentType?.Fields.Any(f => f.taxonomy != null && f.taxonomy.TextFieldId == Id) ?? false;
        }

        public Field Clone()
        {
            return Clone(ContentType);
        }

        /// <summary>
        /// A copy that belongs to the given content type, keeping this field's state (such as a
        /// folder default).
        /// </summary>
        public Field Clone(miveRenContentType contentType)
        {
            var clone = (Field)MemberwiseClone();
            clone.ContentType = contentType;
            clone.Choices = Choices.Select(c => c.Clone()).ToList();
            clone.Properties = new Dictionary<string, string>(Properties);
            clone.CustomizedProperties = new Dictionary<string, string>(CustomizedProperties);
            return clone;
        }

        public override string ToString() => DisplayName;

        /// <summary>
        /// One choice of a choice or lookup field: for a lookup the item id and its text, for a
        /// choice field the text twice. It equals another choice with the same id and text, and a
        /// string that is its text.
        /// </summary>
        [DataContract]
        public class Choice : IFieldChoiceValue
        {
            public Choice(string id, string displayName)
            {
                Id = id;
                DisplayName = displayName;
            }

            [DataMember] public string Id { get; private set; }
            [DataMember] public string DisplayName { get; private set; }

            /// <summary>
            /// For a lookup choice the other columns of its item by internal name, which the custom
            /// field pack filters on.
            /// </summary>
            [DataMember] public Dictionary<string, string> Values { get; private set; } = new Dictionary<string, string>();

            public Choice Clone() => new Choice(Id, DisplayName) { Values = new Dictionary<string, string>(Values ?? new Dictionary<string, string>()) };

            public override bool Equals(object obj)
            {
                if (obj is string text) return text == DisplayName;
                return obj is Choice other && other.Id == Id && other.DisplayName == DisplayName;
            }

            public override int GetHashCode() => (DisplayName ?? string.Empty).GetHashCode();

            public override string ToString() => DisplayName;
        }

        public class LookupInfo
        {
            public string List { get; set; }
            public string WebId { get; set; }
            public string ShowField { get; set; }
            public List<Choice> Choices { get; set; }
            public bool IsCustomFieldPackLookup => CustomFieldPack != null;
            public CustomFieldPackInfo CustomFieldPack { get; set; }
        }

        public class CustomFieldPackInfo
        {
            public bool IsActiveLookup { get; set; }
            public bool IsCascadingLookup { get; set; }
            public bool LookupListHasActiveField { get; set; }
            public string CascadeParentField { get; set; }
            public string CascadeFilterField { get; set; }
        }

        public class ChoiceInfo
        {
            public bool FillInChoice { get; set; }
        }

        public class Number
        {
            public bool IsPercentage { get; set; }
        }

        public class BdcInfo
        {
            public string BdcField { get; set; }
            public string SecondaryFieldBdcNames { get; set; }
            public string SecondaryFieldWssNames { get; set; }
        }

        public class TaxonomyInfo
        {
            public bool IsKeyword { get; set; }
            public Guid TextFieldId { get; set; }
        }
    }
}
