/*
 * Turns a file list item and a field name, passed as the binding parameter, into display text for
 * WPF. Lookup runs in a fixed order: the DocIcon and DeletedDate special cases, then a public
 * instance property found by reflection, then the item's Fields entry under the plain or
 * "ows_"-prefixed key. For recent and shared items, the raw field text is then reshaped by its
 * field type: taxonomy labels are cut out of separator strings, and dates, numbers and currency
 * are formatted with a culture. That culture comes from the field's LCID, the item's site or the
 * current thread. Formatting failures fall back to the unformatted value, and a failure outside
 * that step is logged and yields null.
 */
namespace RallaVik.DMF.WPFExtensions
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Globalization;
    using System.Linq;
    using System.Reflection;
    using System.Text;
    using System.Threading;
    using System.Xml.Linq;
    
    using RallaVik.DMF.ServiceProxy;
    using RallaVik.DMF.Types;
    using RallaVik.DMF.WPFExtensions.Utilities;
    using RallaVik.SharePoint.Types;
    using RallaVik.SharePoint.Types.Utilities;

    using ServiceContracts = RallaVik.DMF.ServiceTypes.ServiceContracts;

    /// <summary>
    /// Class for converting calls from the WPF libray for display...
    /// </summary>
    public class SlimListItemPropertyObjectConverter : OneWayConverter
    {
        /// <summary>
        /// Returns string.Empty when the value is not a FileListItem or the parameter is not a
        /// non-blank string, so the binding shows nothing rather than failing.
        /// </summary>
        [SuppressMessage("Code Quality", "IDE0051", Justification = "Add a method, if needed to be public...")]
        [SuppressMessage("ReSharper", "ArrangeThisQualifier", Justification = "Clearer the way it is.")]
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Any exception not handled by the inner try below is traced as a warning, and the
            // binding gets null instead of an exception.
            try
            {
                FileListItem fileItem = value as FileListItem;

                // The as-cast above gives null for any other type, so this test also covers a null
                // value.
                if (!(fileItem is FileListItem))
                {
                    return string.Empty;
                }

                string fieldId = parameter as string;

                if (!(fieldId is string) || string.IsNullOrWhiteSpace(fieldId))
                {
                    return string.Empty;
                }

                // document icon
                if (fieldId == "DocIcon")
                {
                    // DocIcon prefers the plain key over the "ows_" key and returns null, not
                    // string.Empty, when neither key exists. For example, if only "ows_DocIcon" is
                    // present, its DisplayValue is returned.
                    string owsValue = fileItem.Fields.ContainsKey("ows_" + fieldId) ? fileItem.Fields["ows_" + fieldId].DisplayValue : null;
                    return fileItem.Fields.ContainsKey(fieldId) ? fileItem.Fields[fieldId].DisplayValue : owsValue;
                }

                // deleted date
                if (fieldId == "DeletedDate")
                {
                    // Only a recycled item with a "Deleted" field that parses as ISO 8601 returns
                    // early; every other case falls through to the property and field lookups
                    // below, using the name "DeletedDate".
                    if ((fileItem is RecycledFileItem)
                        && fileItem.Fields.ContainsKey("Deleted"))
                    {
                        if (DateTimeUtility.TryParseISO8601String(fileItem.Fields["Deleted"].Value, out DateTime deleted))
                        {
                            return ConvertDateTimeProperty(fileItem, deleted);
                        }
                    }
                }

                // property - type something other than had encapsulated fields for performance...
                PropertyInfo fileItemPropertyInfo = fileItem.GetType().GetProperty(
                    fieldId,
                    BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);

                // The property search ignores case, so "title" finds a Title property. A property
                // whose value is null counts as not found, and lookup continues in Fields.
                if ((fileItemPropertyInfo != null) && (fileItemPropertyInfo .GetValue(fileItem, null) != null))
                {
                    object dataVal = fileItemPropertyInfo.GetValue(fileItem, null);

                    // DateTime property values are formatted through the item's culture; any other
                    // property value goes back as the raw object, not as a string.
                    if (dataVal is DateTime time)
                    {
                        return ConvertDateTimeProperty(fileItem, time);
                    }
                    
                    return dataVal;
                }

                // from encapsulated fields
                string fieldVal = string.Empty;

                // The exact key is tried before the "ows_" prefixed key; when neither exists,
                // string.Empty is returned and no type-based formatting is attempted.
                if (fileItem.Fields.ContainsKey(fieldId))
                {
                    fieldVal = fileItem.Fields[fieldId].DisplayValue;
                }
                else if (fileItem.Fields.ContainsKey("ows_" + fieldId))
                {
                    fieldVal = fileItem.Fields["ows_" + fieldId].DisplayValue;
                }
                else
                {
                    return string.Empty;
                }

                // Errors while reformatting are traced and swallowed, so the DisplayValue read
                // above is still returned as it stood before the failing step.
                try
                {
                    // For recent items the field's type comes from RecentFields, matched
                    // case-insensitively, while the text comes from Fields. Without a match the
                    // default pair has a null Key, and the text is returned unformatted.
                    if (fileItem is RecentFileItem recentFileItem)
                    {
                        KeyValuePair<string, FileItemField> recentField =
                            recentFileItem.RecentFields.FirstOrDefault(k => k.Key.ToLowerInvariant() == fieldId.ToLowerInvariant());

                        if (recentField.Key != null)
                        {
                            recentField = recentFileItem.RecentFields.FirstOrDefault(k => k.Key.ToLowerInvariant() == fieldId.ToLowerInvariant());
                            FileItemField field = recentField.Value;

                            // A single taxonomy value keeps only the text after its last
                            // separator: "a|b" becomes "b", "x;##y" becomes "y" and "1;#Label"
                            // becomes "Label". The "|" form is checked first, then ";##", then
                            // ";#".
                            if (field.SourceType == "TaxonomyFieldType")
                            {
                                if (fieldVal.Contains("|"))
                                {
                                    fieldVal = fieldVal.Substring(fieldVal.LastIndexOf("|", StringComparison.Ordinal) + 1);
                                }
                                else if (fieldVal.Contains(";##"))
                                {
                                    fieldVal = fieldVal.Substring(fieldVal.LastIndexOf(";##", StringComparison.Ordinal) + 3);
                                }
                                else if (fieldVal.Contains(";#"))
                                {
                                    fieldVal = fieldVal.Substring(fieldVal.LastIndexOf('#') + 1);
                                }
                            }
                            else if (field.SourceType == "TaxonomyFieldTypeMulti")
                            {
                                // Each multi-value piece has any ';' replaced by ':' and the
                                // pieces are joined with ";". A separator is added only once the
                                // builder already holds text.
                                StringBuilder sbValue = new StringBuilder();
                                
                                // Remove wss id's or guid's from multi value fields
                                if (fieldVal.Contains('|'))
                                {
                                    // With "|" present, the text is split on ";#" and each piece
                                    // keeps what follows its last "|". A piece with no "|" stays
                                    // whole, because LastIndexOf returns -1. Example: "a|b;#c|d"
                                    // gives "b;d".
                                    string[] itemArray = fieldVal.Split(new[] {";#"}, StringSplitOptions.RemoveEmptyEntries);

                                    // ReSharper disable once ForCanBeConvertedToForeach
                                    // ReSharper disable once IdentifierTypo
                                    for (int i = 0; i < itemArray.Length; i++)
                                    {
                                        if (sbValue.ToString() == string.Empty)
                                        {
                                            sbValue.Append(itemArray[i].Substring(itemArray[i].LastIndexOf("|", StringComparison.Ordinal) + 1).Replace(';', ':'));
                                        }
                                        else
                                        {
                                            sbValue.Append(";");
                                            sbValue.Append(itemArray[i].Substring(itemArray[i].LastIndexOf("|", StringComparison.Ordinal) + 1).Replace(';', ':'));
                                        }
                                    }
                                }
                                else if (fieldVal.Contains(";##"))
                                {
                                    // Pieces alternate between an id and a label, so only odd
                                    // indexes 1, 3, 5… are kept. Example: "1;##A;##2;##B" splits
                                    // into ["1","A","2","B"] and gives "A;B".
                                    string[] itemArray = fieldVal.Split(new[] { ";##" }, StringSplitOptions.RemoveEmptyEntries);

                                    // ReSharper disable once IdentifierTypo
                                    for (int i = 1; i < itemArray.Length; i = i + 2)
                                    {
                                        if (sbValue.ToString() == string.Empty)
                                        {
                                            sbValue.Append(itemArray[i].Replace(';', ':'));
                                        }
                                        else
                                        {
                                            sbValue.Append(";");
                                            sbValue.Append(itemArray[i].Replace(';', ':'));
                                        }
                                    }
                                }
                                else if (fieldVal.Contains(";#"))
                                {
                                    // Same pairing as above with the ";#" separator: "1;#A;#2;#B"
                                    // gives "A;B".
                                    string[] itemArray = fieldVal.Split(new[] { ";#" }, StringSplitOptions.RemoveEmptyEntries);

                                    // ReSharper disable once IdentifierTypo
                                    for (int i = 1; i < itemArray.Length; i = i + 2)
                                    {
                                        if (sbValue.ToString() == string.Empty)
                                        {
                                            sbValue.Append(itemArray[i].Replace(';', ':'));
                                        }
                                        else
                                        {
                                            sbValue.Append(";");
                                            sbValue.Append(itemArray[i].Replace(';', ':'));
                                        }
                                    }
                                }

                                // If none of the three separators occurs, the builder stays empty,
                                // so a multi taxonomy value without separators is shown as an
                                // empty string.
                                fieldVal = sbValue.ToString();
                            }
                            else
                            {
                                // The switch key is SourceType when set, else Type, lowercased.
                                // The "taxonomyfieldtypemulti" case is reached only when
                                // SourceType is empty and Type names it, or when SourceType
                                // differs from "TaxonomyFieldTypeMulti" only in letter case.
                                switch (string.IsNullOrEmpty(field.SourceType) ? field.Type.ToLowerInvariant() : field.SourceType.ToLowerInvariant())
                                {
                                    case "taxonomyfieldtypemulti":
                                        fieldVal = Taxonomy.FormatForDisplay(fieldVal, field.Type, false);
                                        break;
                                    case "datetime":
                                        // For a RecentFileItem this helper returns its input
                                        // unchanged, so date text from recent items passes through
                                        // as it was read.
                                        fieldVal = ConvertDateValueByFieldOrFileListItem(recentFileItem, field, fieldVal);
                                        break;
                                    case "number":
                                        fieldVal = ConvertNumber(fieldVal, field, recentFileItem);
                                        break;
                                    case "currency":
                                        fieldVal = ConvertCurrency(fieldVal, field, recentFileItem);
                                        break;
                                    case "lookup":
                                    case "user":
                                    case "file":
                                        // Drops everything up to and including the first '#' and
                                        // trims, so "5;#Name" becomes "Name"; with no '#', IndexOf
                                        // gives -1 and the whole string is trimmed.
                                        fieldVal = fieldVal.Substring(fieldVal.IndexOf('#') + 1).Trim();
                                        break;
                                    case "usermulti":
                                    case "lookupmulti":
                                        fieldVal = PropertyObjectConverter.ConvertLookupMulti(fieldVal);
                                        break;
                                    case "multichoice":
                                        fieldVal = PropertyObjectConverter.ConvertMultiChoice(fieldVal);
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                    }
                    else if (fileItem is SharedListItem shareItem)
                    {
                        // Shared items take the field type from their own Fields, matched
                        // case-insensitively; only datetime, user and file values are reshaped,
                        // and all others are returned as read.
                        KeyValuePair<string, FileItemField> field =
                            shareItem.Fields.FirstOrDefault(k => k.Key.ToLowerInvariant() == fieldId.ToLowerInvariant());

                        if (field.Key != null)
                        {
                            field = shareItem.Fields.FirstOrDefault(k => k.Key.ToLowerInvariant() == fieldId.ToLowerInvariant());
                            FileItemField fileItemField = field.Value;

                            switch (string.IsNullOrEmpty(fileItemField.SourceType) ?
                                fileItemField.Type.ToLowerInvariant() :
                                fileItemField.SourceType.ToLowerInvariant())
                            {
                                case "datetime":
                                    fieldVal = ConvertDateValueByFieldOrFileListItem(shareItem, fileItemField, fieldVal);
                                    break;
                                case "user":
                                case "file":
                                    // Same first-'#' cut as for lookup and user values above:
                                    // "7;#Owner" becomes "Owner".
                                    fieldVal = fieldVal.Substring(fieldVal.IndexOf('#') + 1).Trim();
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }
                catch (Exception exc)
                {
                    // Logged as an error rather than a warning, and the method still returns a
                    // string.
                    DMFUtilities.Trace.WriteError(exc.ToString());
                }

                // Returns the value after whatever reshaping completed before any failure.
                return fieldVal;
            }
            catch (Exception exc)
            {
                // The full exception text, including its stack trace, goes into the warning.
                DMFUtilities.Trace.WriteWarning(string.Format("Warning - Failed 'SlimListItemPropertyObject' convert:\r\n{0}", exc));
                return null;
            }
        }

        /// <summary>
        /// Reformats only plain numeric text (digits, '.', ',' and spaces). Text holding anything
        /// else, such as a currency symbol or a minus sign, is returned unchanged, as is any text
        /// that fails to parse or format.
        /// </summary>
        private static string ConvertCurrency(string value, FileItemField field, RecentFileItem recentFileItem)
        {
            string oriValue = value;
            try
            {
                string allowedChars = "01234567890., ";

                if (value.All(c => allowedChars.Contains(c)))
                {
                    // Parsing the schema here means malformed SchemaXml throws into the catch
                    // below and the original text is returned.
                    XDocument schemaXml = XDocument.Parse(field.SchemaXml);
                    CultureInfo culture = GetCultureInfoFromField(field, recentFileItem);

                    // Parses first with the field's culture and then with the current culture, so
                    // "1,5" can still parse under a culture that uses ',' as its decimal
                    // separator.
                    if (decimal.TryParse(
                        new string(value.Where(c => allowedChars.Contains(c)).ToArray()),
                        NumberStyles.Currency,
                        culture.NumberFormat,
                        out decimal monetary) ||
                        decimal.TryParse(
                        new string(value.Where(c => allowedChars.Contains(c)).ToArray()),
                        NumberStyles.Currency,
                        CultureInfo.CurrentCulture.NumberFormat,
                        out monetary))
                    {
                        // When the schema gives a non-negative number of decimal places, it
                        // overrides the culture's currency digits. This writes to the culture
                        // object that GetCultureInfoFromField returned.
                        int? decimals = RallaVik.SharePoint.Types.NumberFieldValueConverter.GetNumberOfDecimalPlacesFromField(schemaXml);

                        if (decimals > -1)
                        {
                            culture.NumberFormat.CurrencyDecimalDigits = decimals.Value;
                        }

                        // Example: 1234.5 with an en-US culture and 2 decimals gives "$1,234.50".
                        // Removing spaces also strips any space a culture puts between the amount
                        // and its symbol.
                        value = monetary.ToString("C", culture).Replace(" ", "");
                    }
                    else
                    {
                        value = oriValue;
                    }
                }
            }
            catch
            {
                value = oriValue;
            }

            return value;
        }

        /// <summary>
        /// Unlike currency, spaces and minus signs fail the character test, so "1 000" or "-5" is
        /// returned exactly as given.
        /// </summary>
        private static string ConvertNumber(string value, FileItemField field, FileListItem fileItem)
        {
            string oriValue = value;
            try
            {
                string allowedChars = "01234567890.,";

                if (value.All(c => allowedChars.Contains(c)))
                {
                    XDocument schemaXml = XDocument.Parse(field.SchemaXml);
                    CultureInfo culture = GetCultureInfoFromField(field, fileItem);
                    // The same culture is passed for reading and for display, and the field's
                    // DisplayFormat is handed on to the converter.
                    value = NumberFieldValueConverter.ConvertToDisplayValue(value, schemaXml, culture, culture, true, field.DisplayFormat);
                }
            }
            catch
            {
                value = oriValue;
            }

            return value;
        }

        /// <summary>
        /// Recent items return the text untouched. Text that is not ISO 8601 becomes string.Empty,
        /// while any exception returns the original text.
        /// </summary>
        private static string ConvertDateValueByFieldOrFileListItem(FileListItem fileItem, FileItemField field, string actualValue)
        {
            string returnValue;

            if (fileItem is RecentFileItem)
            {
                return actualValue;
            }

            try
            {
                if (!DateTimeUtility.TryParseISO8601String(actualValue, out DateTime time))
                {
                    return string.Empty;
                }

                // The culture is looked up from the item's encoded absolute URL and the server
                // registered for its web application; a null result falls back to the current
                // culture on the next step.
                CultureInfo culture = CultureInfoUtils.GetCultureInfo(
                    fileItem.Fields["ows_EncodedAbsUrl"]?.Value,
                    DMFUtilities.ServerCollection.Current[fileItem.WebAppURL],
                    false);

                culture = culture ?? CultureInfo.CurrentCulture;

                // UTC or local times are shown in local time; a time of Unspecified kind is shown
                // as parsed, with no zone shift.
                if (time.Kind != DateTimeKind.Unspecified)
                {
                    time = time.ToLocalTime();
                }

                // "DateOnly" shows only the short date; everything else shows short date, a space,
                // then short time, which under en-US is "M/d/yyyy h:mm tt".
                if (!string.IsNullOrEmpty(field.DisplayFormat) && field.DisplayFormat == "DateOnly")
                {
                    returnValue = time.ToString(culture.DateTimeFormat.ShortDatePattern, culture.DateTimeFormat);
                }
                else
                {
                    returnValue = time.ToString(culture.DateTimeFormat.ShortDatePattern + " " + culture.DateTimeFormat.ShortTimePattern, culture.DateTimeFormat);
                }
            }
            catch 
            {
                // Any failure while resolving the culture or formatting returns the raw text
                // rather than an empty string.
                returnValue = actualValue;
            }

            return returnValue;
        }

        /// <summary>
        /// Recent and recycled items use the thread culture directly. Other items first find a site
        /// path, trying SitePath, then the "Site" field, then a local service lookup from
        /// ContainerPath, then one from FullFilePath. The site's web culture is used when found,
        /// and the thread culture otherwise.
        /// </summary>
        private static string ConvertDateTimeProperty(FileListItem fileItem, DateTime time)
        {
            string sitePath;

            try
            {
                if ((fileItem is RecentFileItem) || ((fileItem is RecycledFileItem)))
                {
                    CultureInfo myCulture = Thread.CurrentThread.CurrentCulture;
                    return time.ToString(myCulture.DateTimeFormat.ShortDatePattern + " " + myCulture.DateTimeFormat.ShortTimePattern, myCulture.DateTimeFormat);
                }
                else
                {
                    sitePath = string.Empty;

                    if (!string.IsNullOrWhiteSpace(fileItem.SitePath))
                    {
                        sitePath = fileItem.SitePath;
                    }
                    else if (fileItem.Fields.ContainsKey("Site"))
                    {
                        sitePath = fileItem.Fields["Site"].Value;
                    }
                    else if (!string.IsNullOrWhiteSpace(fileItem.ContainerPath))
                    {
                        // The callback assigns sitePath, which the blank check below then reads.
                        LocalServiceClient.LocalServiceNoCallback.RunOnChannel<ServiceContracts.ILocalDMFServiceNoCallBack>(proxy =>
                        {
                            sitePath = proxy.GetWebUrlFromUrl(fileItem.ContainerPath);
                        });
                    }
                    else if (!string.IsNullOrWhiteSpace(fileItem.FullFilePath))
                    {
                        LocalServiceClient.LocalServiceNoCallback.RunOnChannel<ServiceContracts.ILocalDMFServiceNoCallBack>(proxy =>
                        {
                            sitePath = proxy.GetWebUrlFromUrl(fileItem.FullFilePath);
                        });
                    }

                    if (string.IsNullOrWhiteSpace(sitePath))
                    {
                        // No site path resolved, so time.ToString with only a format provider
                        // gives the thread culture's general "G" pattern, which includes seconds.
                        return time.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat);
                    }

                    // The server URL taken from the site path selects the server entry used for
                    // the culture lookup.
                    string serverUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(sitePath);

                    CultureInfo culture = CultureInfoUtils.GetWebsCultureInfo(
                        sitePath, 
                        DMFUtilities.ServerCollection.Current[serverUrl],
                        false) ?? Thread.CurrentThread.CurrentCulture;

                    // Same short date plus short time pattern as
                    // ConvertDateValueByFieldOrFileListItem, but using the web's culture.
                    return time.ToString(culture.DateTimeFormat.ShortDatePattern + " " + culture.DateTimeFormat.ShortTimePattern, culture.DateTimeFormat);
                }
            }
            catch
            {
                // Any failure, including one from the service calls, falls back to the thread
                // culture's general "G" pattern.
                return time.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat);
            }
        }

        /// <summary>
        /// A non-zero LCID on the field wins. Otherwise the culture is looked up from the item's
        /// encoded absolute URL when that key exists, or from FullFilePath when it does not, in
        /// both cases with the server of the item's web application.
        /// </summary>
        private static CultureInfo GetCultureInfoFromField(FileItemField field, FileListItem fileItem)
        {
            CultureInfo culture;

            if (field.LCID != 0)
            {
                // Passing false ignores the user's regional overrides, so the culture holds the
                // default settings for that LCID.
                culture = new CultureInfo(field.LCID, false);
            }
            else if (fileItem.Fields.ContainsKey("ows_EncodedAbsUrl"))
            {
                culture = CultureInfoUtils.GetCultureInfo(
                    fileItem.Fields["ows_EncodedAbsUrl"].Value,
                    DMFUtilities.ServerCollection.Current[fileItem.WebAppURL],
                    true);
            }
            else
            {
                culture = CultureInfoUtils.GetCultureInfo(
                    fileItem.FullFilePath,
                            DMFUtilities.ServerCollection.Current[fileItem.WebAppURL],
                            true);
            }

            return culture;
        }
    }
}
