using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// A content type built from site schema that records which fields can be promoted into Open
    /// XML document properties.
    /// </summary>
    public class DmfSpContentType : miveRenContentType
    {
        private readonly List<Field> openXmlSchemaFields = new List<Field>();
        private List<string> sourceIds;

        // DMF Content types cannot be constructed without fields for the list they are attached to.  
        // This could be avoided if Webs.GetContentType and ContentTypes.GetContentTypes returned schema xml with <fields> element
        // but currently they don't.

        // It may be possible to translate the field reference "<FieldReference Name=..." into a field definition as the
        // specfication for FieldRefDefinitions_Behaviors states:
        /*
         * If a field reference occurs in the context of a list item, the preceding definition serves as a reference to a site 
         * column. In this context, the field reference is an implicit consumption of the Field element defined as a site column, 
         * such that all of the XML that defines the site column is incorporated as a child element of the reference.
        */

        // Since only some fields are of value to us then it seems of little worth in trying to find matching fields in the source lists.

        public DmfSpContentType(XmlNode schemaXmlFromListsWebService, ImvSpList list, miveRenSite site)
            : base(schemaXmlFromListsWebService, list, site)
        {
            // Both constructors that take a list always throw, so instances can only be built from
            // site schema.
            throw new InvalidOperationException();
        }

        public DmfSpContentType(String schemaXmlFromServerObject, ImvSpList list, miveRenSite site)
            : base(schemaXmlFromServerObject, list, site)
        {
            throw new InvalidOperationException();
        }

        public DmfSpContentType(XmlNode schemaXmlFromListsWebService, miveRenSite site)
            : base(schemaXmlFromListsWebService, site) { Initialise(); }

        public DmfSpContentType(String schemaXmlFromServerObject, miveRenSite site)
            : base(schemaXmlFromServerObject, site) { Initialise(); }

        private void Initialise()
        {
            // The field is looked up by internal name and assumed to exist in Fields.
            foreach (XmlElement fieldElement in fieldsNodes)
            {
                string internalName = fieldElement.GetAttribute("Name");

                Field field = Fields.Find(x => x.InternalName == internalName);

                if (IsOpenXmlSchemaField(field))
                {
                    openXmlSchemaFields.Add(field);
                }
            }

            // Braces are trimmed and duplicates removed, so "{abc}" and "abc" give one source ID.
            sourceIds = OpenXmlSchemaFields.Select(f => f.SourceID.Trim('{', '}')).Distinct().ToList();
        }

        public List<Field> OpenXmlSchemaFields { get { return openXmlSchemaFields; } }

        /// <summary>
        /// Excludes computed, system and taxonomy fields and the core document properties, which
        /// cannot be promoted.
        /// </summary>
        private static bool IsOpenXmlSchemaField(Field f)
        {
            switch (f.Type)
            {
                case "Computed":
                case "Calculated":
                case "WorkflowStatus":
                case "TaxonomyFieldType":
                case "TaxonomyFieldTypeMulti":
                    return false;
            }

            switch (f.InternalName)
            {
                case "FileLeafRef":
                case "Created":
                case "Modified":
                case "Modified_x0020_By":
                case "Created_x0020_By":
                    return false;
            }

            switch (f.InternalName)
            {
                // known fields that cannot be used for promotion
                // http://msdn.microsoft.com/en-us/library/dd920409.aspx
                case "Title":
                case "Subject":
                case "_Author":
                case "Keywords":
                case "_Comments":
                case "_Category":
                case "Slides":
                case "Status":
                case "ContentType":
                    return false;
            }

            return true;
        }
    }
}
