/*
 * Writes SharePoint field values into an Office file in two forms: as custom document properties
 * and as a block of server-properties XML. Apply checks its arguments and first gives server ids
 * to any selected users who lack one. If the RemoveAllDocumentPropertiesOnSave setting is on, it
 * drops Title from the list and removes the file's document information. It then runs
 * ApplyCustomProperties and ApplyXmlProperties, in that order. Both passes use GetProperty to pick
 * a property class by field type, and both skip the fields that IgnoreField rejects. Each method
 * catches and traces its own exceptions, so a failed argument check is logged rather than thrown
 * to the caller.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Principal;
using System.Text;
using System.Xml;
using DMFUtilities;
using rallavik.office.utilities;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions;
using RallaVik.SharePoint.Types;
using Microsoft.Office.Core;

namespace RallaVik.DMF.Office
{
    static class SharePointProperties
    {
        /// <summary>
        /// Apply and ApplyCustomProperties compare this name ignoring case, while ApplyXmlProperty
        /// and IgnoreField use exact, case-sensitive equality.
        /// </summary>
        const string TitleFieldName = "Title";
        /// <summary>
        /// contentType may be null. When it is given, it is wrapped in DmfSpContentType so that the
        /// XML part is added together with a schema built from it.
        /// </summary>
        internal static void Apply(IDmfOfficeFile file, string originalFileExtension, string intendedFileExtension, List<FieldValue> fieldValues,
                                     string webServiceUrl, miveRenContentType contentType, Server server, string siteUrl,
                                     CultureInfo cultureInfo)
        {
            try
            {
                Trace.WriteInformation(nameof(Apply));

                if (file == null)
                    throw new ArgumentNullException(nameof(file));

                if (string.IsNullOrEmpty(intendedFileExtension))
                    throw new ArgumentNullException(nameof(intendedFileExtension));

                if (fieldValues == null)
                    throw new ArgumentNullException(nameof(fieldValues));

                if (string.IsNullOrEmpty(webServiceUrl))
                    throw new ArgumentNullException(nameof(webServiceUrl));

                // This must run before any property is built: users with Id -1 receive their
                // server ids and a refreshed DisplayValue, and SpProperty_User later writes those
                // values.
                UserUtility.EnsureUsersInSharePoint(fieldValues, webServiceUrl, server);

                // With the setting on, Title fields (matched ignoring case) are filtered out
                // before either pass, so neither pass writes Title from the field values.
                if (DMFSettings.Current.RemoveAllDocumentPropertiesOnSave.Value)
                {
                    fieldValues = fieldValues.FindAll(x => !x.Field.InternalName.Equals(TitleFieldName, StringComparison.OrdinalIgnoreCase));
                    file.RemoveDocumentInformation();
                }

                // Custom properties are written before the XML block. ApplyXmlProperty also writes
                // the ContentTypeId custom property and the built-in Title and Keywords
                // properties.
                ApplyCustomProperties(file, fieldValues, server, siteUrl, cultureInfo);

                var ct = contentType == null ? null : new DmfSpContentType(contentType.XML, contentType.site);
                ApplyXmlProperties(file, fieldValues, ct, server, siteUrl, cultureInfo);

            }
            catch (Exception e)
            {
                Trace.WriteError(e);
            }

        }

        /// <summary>
        /// Sets one custom property for each usable field, and deletes a custom property whose name
        /// decodes to Title. Each field has its own try, so a field that throws is traced and the
        /// loop moves on to the next one.
        /// </summary>
        private static void ApplyCustomProperties(IOfficeFile file, List<FieldValue> fieldValues,
                                                  Server server, string siteUrl, CultureInfo cultureInfo)
        {
            try
            {
                Trace.WriteInformation(nameof(ApplyCustomProperties));

                var props = file.CustomDocumentProperties;

                // A name without an extension also counts as XML format, so a file named "Report"
                // gets isXmlFileFormat true without asking FileUtils.
                var isXmlFileFormat = string.IsNullOrEmpty(Path.GetExtension(file.Name)) || FileUtils.IsXmlFileFormat(file.Name);

                foreach (var fieldValue in fieldValues)
                {
                    try
                    {
                        var field = fieldValue?.Field;
                        if (field == null)
                        {
                            Trace.WriteWarning("Field \"" + fieldValue?.FieldsName + "\" has a null Field property. Ignoring Field");
                            continue;
                        }

                        // Keyword taxonomy fields skip the set step here. ApplyXmlProperty copies
                        // their value into the built-in Keywords property instead.
                        if (field.taxonomy == null || !field.taxonomy.IsKeyword)
                        {
                            Trace.WriteInformation($"Checking Field {fieldValue.Field.Name}");

                            if (IgnoreField(field))
                            {
                                Trace.WriteInformation($"Ignoring Field {fieldValue.Field.Name}");
                                continue;
                            }
                            
                            var prop = GetProperty(fieldValue, server, siteUrl, cultureInfo, isXmlFileFormat);
                            prop.SetCustomDocumentProperty(props);

                            Trace.WriteInformation($"Field {fieldValue.Field.Name} Set");
                        }

                        // This step is reached only by keyword taxonomy fields and by fields that
                        // passed IgnoreField. A field whose exact internal name is "Title" has
                        // already continued above.
                        var direk = field.InternalName;

                        if (string.IsNullOrWhiteSpace(direk))
                            continue;

                        // Internal names can be XML-encoded, so the name is decoded first. A
                        // decoded match on Title, ignoring case, causes any stale custom property
                        // of that name to be deleted.
                        var decoded = XmlConvert.DecodeName(direk);
                        if (decoded != null && decoded.Equals(TitleFieldName, StringComparison.OrdinalIgnoreCase))
                        {
                            Trace.WriteInformation($"Ignoring Title Field {fieldValue.Field.Name}");

                            var prop = GetProperty(fieldValue, server, siteUrl, cultureInfo, isXmlFileFormat);
                            prop.DeleteCustomDocumentProperty(props);
                        }
                    }
                    catch (Exception e)
                    {
                        Trace.WriteError($"Loop Exception:{e}");
                    }
                }
            }
            catch (Exception e)
            {
                Trace.WriteError(e);
            }

        }

        /// <summary>
        /// Joins each field's XML fragment inside a documentManagement element, which sits inside a
        /// p:properties root. It deletes the file's existing server properties and adds the new
        /// XML. If no field yields a fragment, an empty documentManagement element is still
        /// written.
        /// </summary>
        private static void ApplyXmlProperties(IOfficeFile file, List<FieldValue> fieldValues, DmfSpContentType ct,
                                               Server server, string siteUrl, CultureInfo cultureInfo)
        {
            try
            {
                Trace.WriteInformation(nameof(ApplyXmlProperties));

                var props = new StringBuilder();
                foreach (var fieldValue in fieldValues)
                {
                    var textProperty = ApplyXmlProperty(file, server, siteUrl, cultureInfo, fieldValue);
                    if (!string.IsNullOrEmpty(textProperty))
                        props.Append(textProperty);
                }

                var xml = string.Format("<?xml version='1.0'?>" +
                                        "\r\n\t\t                        <p:properties xmlns:p='http://schemas.microsoft.com/office/2006/metadata/properties' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:pc='http://schemas.microsoft.com/office/infopath/2007/PartnerControls'>" +
                                        "\r\n\t\t                            <documentManagement>{0}</documentManagement>" +
                                        "\r\n\t\t                        </p:properties>", props);
                file.ServerProperties.Delete();

                // Without a content type the XML is added on its own. With one, the schema from
                // OpenXmlSchema is passed along with it.
                if (ct == null)
                {
                    file.ServerProperties.Add(xml);
                }
                else
                {
                    var schema = new OpenXmlSchema(ct);
                    file.ServerProperties.Add(xml, schema.Get());
                }


            }
            catch (Exception e)
            {
                Trace.WriteError(e);
            }
        }

        /// <summary>
        /// Returns one field's XML fragment, or an empty string when the field is skipped, is
        /// ContentTypeId, or throws. Along the way it may set the ContentTypeId custom property and
        /// the built-in Title and Keywords properties.
        /// </summary>
        private static string ApplyXmlProperty(IOfficeFile file, Server server, string siteUrl, CultureInfo cultureInfo,
                                               FieldValue fieldValue)
        {
            try
            {
                var propertyXml = string.Empty;
                var field = fieldValue?.Field;
                if (field == null)
                {
                    Trace.WriteWarning("Field \"" + fieldValue?.FieldsName + "\" has a null Field property. Ignoring Field");
                    return String.Empty;
                }
                // An ignored field is still let through when its internal name is exactly Title.
                // For example, a read-only Title field fails the second clause, so it goes on to
                // produce XML and to set the built-in Title.
                if (IgnoreField(field) && field.InternalName != TitleFieldName)
                {
                    return string.Empty;
                }

                var props = file.CustomDocumentProperties;

                var isXmlFileFormat = String.IsNullOrEmpty(Path.GetExtension(file.Name)) || FileUtils.IsXmlFileFormat(file.Name);

                var prop = GetProperty(fieldValue, server, siteUrl, cultureInfo, isXmlFileFormat);
                // ContentTypeId is written as a custom property, not as XML, so propertyXml stays
                // empty and the field adds nothing to the block.
                if (field.InternalName == "ContentTypeId")
                {
                    prop.SetCustomDocumentProperty(props);
                }
                else
                {
                    propertyXml = prop.Xml;
                }

                // This test checks FieldsName, not the field's internal name.
                if (fieldValue.FieldsName == TitleFieldName)
                {
                    file.BuiltInDocumentProperties[TitleFieldName].Value = fieldValue.Value;
                }

                // The Keywords property is set only when at least one term is selected. Otherwise
                // any existing Keywords value is left unchanged.
                if (field.taxonomy != null && field.taxonomy.IsKeyword && fieldValue.SelectedTerms.Any())
                {
                    file.BuiltInDocumentProperties["Keywords"].Value = fieldValue.Value;
                }


                return propertyXml;
            }
            catch (Exception e)
            {
                Trace.WriteError(e);
            }

            return string.Empty;
        }

        /// <summary>
        /// Chooses a property class by the field's Type string, using exact case-sensitive matches.
        /// Several lookup and user variants share one class. Number and Currency get the culture,
        /// and DateTime gets the site URL and server. Any other type, such as "Text", falls back to
        /// the base SpProperty.
        /// </summary>
        private static SpProperty GetProperty(FieldValue fieldValue, Server server, string siteUrl, CultureInfo cultureInfo, bool isXmlFileFormat)
        {
            SpProperty prop;
            switch (fieldValue.Field.Type)
            {
                case "Boolean":
                    prop = new SpProperty_Boolean(fieldValue, isXmlFileFormat);
                    break;
                case "BusinessData":
                    prop = new SpProperty_BusinessData(fieldValue, isXmlFileFormat);
                    break;
                case "Choice":
                    prop = new SpProperty_Choice(fieldValue, isXmlFileFormat);
                    break;
                case "DateTime":
                    prop = new SpProperty_DateTime(fieldValue, isXmlFileFormat, siteUrl, server);
                    break;
                case "ActiveLookup":
                case "Lookup":
                case "CascadingLookup":
                case "FilteredLookup":
                    prop = new SpProperty_Lookup(fieldValue, isXmlFileFormat);
                    break;
                case "LookupMulti":
                case "ActiveLookupMulti":
                case "CascadingLookupMulti":
                case "FilteredLookupMulti":
                    prop = new SpProperty_LookupMulti(fieldValue, isXmlFileFormat);
                    break;
                case "MultiChoice":
                    prop = new SpProperty_MultiChoice(fieldValue, isXmlFileFormat);
                    break;
                case "Number":
                case "Currency":
                    prop = new SpProperty_Number(fieldValue, isXmlFileFormat, cultureInfo);
                    break;
                case "TaxonomyFieldType":
                case "TaxonomyFieldTypeMulti":
                    prop = new SpProperty_TaxonomyFieldType(fieldValue, isXmlFileFormat);
                    break;
                case "URL":
                    prop = new SpProperty_Url(fieldValue, isXmlFileFormat);
                    break;
                case "User":
                case "UserMulti":
                    prop = new SpProperty_User(fieldValue, isXmlFileFormat);
                    break;
                default:
                    prop = new SpProperty(fieldValue, isXmlFileFormat);
                    break;

            }
            return prop;
        }

        /// <summary>
        /// Returns true for null, for read-only fields, for taxonomy backing fields, for UDN
        /// fields, and for the internal names FileLeafRef, ContentType, MetaInfo and Title. All
        /// name tests are case-sensitive.
        /// </summary>
        private static bool IgnoreField(Field field)
        {
            if (field == null)
            {
                return true;
            }
            return field.ReadOnly ||
                   field.InternalName == "FileLeafRef" ||
                   field.IsTaxonomyBackingField() ||
                   field.InternalName == "ContentType" ||
                   field.InternalName == "MetaInfo" ||
                   field.InternalName == TitleFieldName ||
                   field.IsUDN;
        }


    }
}
