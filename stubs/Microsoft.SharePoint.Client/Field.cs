// Stand-in for Microsoft.SharePoint.Client.Field (SharePoint CSOM, not served here).
using System;
using Microsoft.SharePoint.Client.Taxonomy;

namespace Microsoft.SharePoint.Client
{
    public class Field : ClientObject
    {
        public Field(ClientRuntimeContext context) : base(context)
        {
        }

        /// <summary>Makes the field of the class its type calls for (calculated, taxonomy or plain).</summary>
        internal static Field Create(ClientRuntimeContext context, Guid id, string internalName, string title, string typeAsString)
        {
            Field field = typeAsString == "Calculated" ? new FieldCalculated(context)
                : typeAsString != null && typeAsString.StartsWith("TaxonomyFieldType", StringComparison.Ordinal) ? new TaxonomyField(context)
                : new Field(context);
            field.Id = id;
            field.InternalName = internalName;
            field.Title = title;
            field.TypeAsString = typeAsString;
            return field;
        }

        public Guid Id { get; internal set; }

        public string InternalName { get; internal set; }

        public string StaticName => InternalName;

        public string Title { get; set; }

        public string TypeAsString { get; internal set; }

        public FieldType FieldTypeKind => Enum.TryParse(TypeAsString, out FieldType kind) ? kind : FieldType.Invalid;

        public string Group { get; set; }

        public bool Hidden { get; set; }

        public bool ReadOnlyField { get; set; }

        public bool Required { get; set; }

        public bool Indexed { get; set; }

        public string DefaultValue { get; set; }

        // Further field properties the parts load; the stand-in holds them without behaviour.
        public bool AutoIndexed { get; internal set; }
        public bool CanToggleHidden { get; internal set; } = true;
        public string CustomFormatter { get; set; }
        public string Description { get; set; }
        public string Direction { get; set; } = "none";
        public bool EnforceUniqueValues { get; set; }
        public string EntityPropertyName => InternalName;
        public bool Filterable { get; internal set; } = true;
        public bool FromBaseType { get; internal set; }
        public bool IsModern { get; internal set; }
        public string JsLink { get; set; }
        public bool NoCrawl { get; set; }
        public string ODataEntitySet { get; internal set; }
        public string ODataTypeName => "SP.Field";
        public bool PinnedToFiltersPane { get; set; }
        public string Scope { get; internal set; }
        public bool Sealed { get; set; }
        public bool Sortable { get; internal set; } = true;
        public string Type => TypeAsString;
        public string TypeDisplayName => TypeAsString;
        public string TypeShortDescription => TypeAsString;
        public int Version { get; internal set; } = 1;
        public string ValidationFormula { get; set; }
        public string ValidationMessage { get; set; }

        public string SchemaXml
        {
            get => _schemaXml ?? $"<Field ID=\"{Id:B}\" Name=\"{InternalName}\" StaticName=\"{InternalName}\" DisplayName=\"{System.Security.SecurityElement.Escape(Title)}\" Type=\"{TypeAsString}\" />";
            set => _schemaXml = value;
        }

        private string _schemaXml;

        /// <summary>Sets the item's value for the field from its text form, as the server validates it.</summary>
        public void ValidateSetValue(ListItem item, string value)
        {
            item[InternalName] = string.IsNullOrEmpty(value) ? null : value;
        }

        public void Update()
        {
        }

        public void DeleteObject()
        {
            RemoveFromParent();
        }
    }
}
