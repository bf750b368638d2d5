/*
 * Holds one list item field: its naming, type and lookup metadata, its stored value and an
 * optional display text. It is filled either through thirteen constructor arguments or by copying
 * the metadata of another IItemField and pairing it with a new value. DisplayValue falls back to
 * Value, so callers always get a string even when no separate display text was set.
 */
using System;

namespace RallaVik.SharePoint.Types
{
    public class ItemField : IItemField
    {
        public string Name { get; set; }
        public string InternalName { get; set; }
        public string CAMLName { get; set; }
        /// <summary>
        /// Virtual, so a derived field can change how its raw value is stored or computed.
        /// DisplayValue reads Value through this property.
        /// </summary>
        public virtual string Value { get; set; }
        public Guid ID { get; set; }
        string _displayValue;
        public string DisplayValue
        {
            get
            {
                // An empty display text counts as unset. For example, DisplayValue "" with Value
                // "42" returns "42", and with Value null it returns "".
                return !string.IsNullOrEmpty(_displayValue) 
                    ? _displayValue 
                    : Value ?? string.Empty;
            }
            set { _displayValue = value; }
        }
        public string Type { get; set; }
        public bool IsLookup { get; set; }
        public string DisplayFormat { get; set; }
        public string SourceType { get; set; }
        public bool Hidden { get; set; }
        public bool IsSharePointInternalField { get; set; }
        public int LCID { get; set; }

        public bool Indexed { get; set; }
        public string SchemaXml { get; set; }

        /// <summary>
        /// Leaves every property at its default. DisplayValue still resolves through Value once
        /// Value is assigned.
        /// </summary>
        public ItemField()
        {
        }

        /// <summary>
        /// Indexed and DisplayValue are not among the arguments. They keep their defaults (false
        /// and unset), so DisplayValue follows Value until it is set.
        /// </summary>
        public ItemField(
                        string internalname,
                        string name,
                        string value,
                        string type,
                        string camlname,
                        Guid id,
                        bool islookup,
                        string displayformat,
                        string sourcetype,
                        int lcid,
                        string schemaXml,
            bool hidden,
			bool isSharePointInternalField)
        {
            Name = name;
            InternalName = internalname;
            Value = value;
            Type = type;
            CAMLName = camlname;
            ID = id;
            IsLookup = islookup;
            DisplayFormat = displayformat;
            SourceType = sourcetype;
            LCID = lcid;
            Hidden = hidden;
            IsSharePointInternalField = isSharePointInternalField;
            SchemaXml = schemaXml;
        }

        /// <summary>
        /// Copies the definition's metadata and takes the value separately. The definition's
        /// DisplayValue and Indexed are not copied, so the new field's display text comes from the
        /// new value.
        /// </summary>
        public ItemField(IItemField fielddef, string value)
        {
            Name = fielddef.Name;
            InternalName = fielddef.InternalName;
            Value = value;
            Type = fielddef.Type;
            CAMLName = fielddef.CAMLName;
            ID = fielddef.ID;
            IsLookup = fielddef.IsLookup;
            DisplayFormat = fielddef.DisplayFormat;
            SourceType = fielddef.SourceType;
            LCID = fielddef.LCID;
            Hidden = fielddef.Hidden;
            IsSharePointInternalField = fielddef.IsSharePointInternalField;
            SchemaXml = fielddef.SchemaXml;
        }
    }
}
