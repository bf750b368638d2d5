/*
 * Writes managed-metadata fields. The XML element is named after the hidden backing text field, or
 * TaxKeywordTaxHTField for TaxKeyword, and holds a Terms element with a TermInfo (name and id) for
 * each selected term. Two custom properties are set: the decoded backing-field name gets
 * FieldTaxonomyValue's formatted string, and the field's own decoded name gets the term values
 * joined by ";#".
 */
using System.Collections.Generic;
using System.Linq;
using rallavik.office.utilities;
using RallaVik.SharePoint.Types;
using System.Xml;
using Microsoft.Office.Core;

namespace RallaVik.DMF.Office
{
    class SpProperty_TaxonomyFieldType : SpProperty
    {
        /// <summary>
        /// Copied into a new list at construction, and replaced by an empty list when fieldValue or
        /// SelectedTerms is null, so the other members never see null.
        /// </summary>
        readonly IList<FieldTaxonomyValue> _selectedTerms;

        internal SpProperty_TaxonomyFieldType(FieldValue fieldValue, bool isXmlFileFormat)
            : base(fieldValue, isXmlFileFormat)
        {
            _selectedTerms = fieldValue?.SelectedTerms?.ToList() ?? new List<FieldTaxonomyValue>();
        }


        internal override string Xml => GetOffice2010Xml();

        internal override void SetCustomDocumentProperty(DocumentProperties props)
        {
            var terms = new List<string>();

            // With no terms selected, neither custom property is written, and any earlier values
            // stay as they were.
            if (!_selectedTerms.Any())
                return;

            foreach (var selectedTerm in _selectedTerms)
            {
                terms.Add(selectedTerm.Value);
            }

            props.TrySetPropertyValue(GetPropName(), FieldTaxonomyValue.ToFormattedStringValue(_selectedTerms));
            // For example, terms with the values "A" and "B" are stored as "A;#B".
            props.TrySetPropertyValue(XmlConvert.DecodeName(fieldValue.Field.InternalName), string.Join(";#", terms));
        }

        private string GetOffice2010Xml()
        {
            var terms = _selectedTerms.Select(Office2010TermXml).ToList();

            var xml = string.Join(string.Empty, terms);

            var tagName = GetTagName();

            return string.Concat("<",
                                 tagName,
                                 " xmlns='",
                                 SourceID,
                                 "'>\r\n\t\t            \t<Terms xmlns='http://schemas.microsoft.com/office/infopath/2007/PartnerControls'>",
                                 xml,
                                 "</Terms>\r\n\t\t            </",
                                 tagName,
                                 ">");
        }

        private static string Office2010TermXml(FieldTaxonomyValue term)
        {
            return string.Join(string.Empty, new[]
            {
                "<TermInfo xmlns='http://schemas.microsoft.com/office/infopath/2007/PartnerControls'>",
                "<TermName xmlns='http://schemas.microsoft.com/office/infopath/2007/PartnerControls'>",
                term.DisplayName,
                "</TermName>",
                "<TermId xmlns='http://schemas.microsoft.com/office/infopath/2007/PartnerControls'>",
                term.TermId.ToString(),
                "</TermId>",
                "</TermInfo>"
            });
        }

        /// <summary>
        /// Returns the nil marker only when no term is selected.
        /// </summary>
        protected override string GetNil()
        {
            if (_selectedTerms.Any())
            {
                return string.Empty;
            }
            return XsiNil;
        }

        /// <summary>
        /// The custom property name is the decoded form of the backing field's name. The XML tag in
        /// GetTagName keeps the encoded form.
        /// </summary>
        private string GetPropName()
        {
            if (fieldValue.Field.InternalName == "TaxKeyword")
                return "TaxKeywordTaxHTField";
            return XmlConvert.DecodeName(GetBackingFieldName());
        }

        private string GetTagName()
        {
            if (fieldValue.Field.InternalName == "TaxKeyword")
                return "TaxKeywordTaxHTField";
            return GetBackingFieldName();
        }

        /// <summary>
        /// Looks through the owning content type's fields for the one whose Id equals the taxonomy
        /// TextFieldId. Returns an empty string when there is no such field.
        /// </summary>
        private string GetBackingFieldName()
        {
            var backingField = fieldValue.Field.ContentType.Fields.FirstOrDefault(f => f.Id == fieldValue.Field.taxonomy.TextFieldId);

            return backingField != null ? backingField.InternalName : string.Empty;
        }
    }
}
