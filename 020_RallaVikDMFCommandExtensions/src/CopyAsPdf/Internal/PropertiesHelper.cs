/*
 * Reads the list item behind a SharePoint file and turns its editable field values into a
 * miveRenFileProperties collection for the PDF copy. GetSourceFilePropertiesAsync opens an
 * authenticated context and resolves the file. LoadEditableFieldsAsync then loads the parent
 * list's fields and filters them, and CreateFileProperties converts each value to a string with
 * GetLegacyFieldValueString. The context is only valid inside the using block, so all loading
 * finishes before it is disposed.
 */
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Types;
using RallaVik.DMF.Interop.Utilities;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Field = Microsoft.SharePoint.Client.Field;

namespace RallaVik.DMF.CommandExtensions.CopyAsPdf.Internal
{
	internal static class PropertiesHelper
	{
		internal static async Task<miveRenFileProperties> GetSourceFilePropertiesAsync(string webUrl, string fileUrl)
		{
			using (var context = await AuthenticationManager.GetAuthenticatedContextAsync(webUrl))
			{
				var serverRelativeUrl = DMFUrlUtility.GetServerRelativeUrl(fileUrl);
				// When DMFUrlUtility reports that the web supports special characters in paths,
				// the ResourcePath overload is used with the decoded URL; otherwise the plain
				// string overload is used.
				var file = DMFUrlUtility.SupportsSpecialCharactersInPath(webUrl)
					? context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeUrl))
					: context.Web.GetFileByServerRelativeUrl(serverRelativeUrl);

				// The item is not loaded here; its FieldValues are filled by the load and query
				// inside LoadEditableFieldsAsync, so that call must come before
				// CreateFileProperties.
				var item = file.ListItemAllFields;

				var fields = await LoadEditableFieldsAsync(context, item);

				var props = CreateFileProperties(item.FieldValues, fields, serverRelativeUrl);
				return props;
			}
		}

		/// <summary>
		/// Gets the collection of editable fields on the specified ListItem
		/// </summary>
		/// <param name="context">The SharePoint ClientContext</param>
		/// <param name="listItem">The ListItem to get the fields of</param>
		/// <returns>List of Field objects representing the editable fields</returns>
		private static async Task<IList<Field>> LoadEditableFieldsAsync(ClientContext context, ListItem listItem)
		{
			var fields = listItem.File.ListItemAllFields.ParentList.Fields;
			context.Load(fields);

			// This first round trip is required because IsEditableField reads Hidden,
			// ReadOnlyField and TypeAsString from the loaded fields.
			await context.ExecuteQueryAsync();

			var result = new List<Field>();

			foreach (var field in fields)
			{
				if (IsEditableField(field))
				{
					result.Add(field);
					// These loads are only queued; they are fulfilled together with the list item
					// by the second ExecuteQueryAsync at the end.
					context.Load(field, f => f.InternalName);
					context.Load(
						field,
						f => f.AutoIndexed,
						f => f.CanToggleHidden,
						f => f.CustomFormatter,
						f => f.DefaultValue,
						f => f.Description,
						f => f.Direction,
						f => f.EnforceUniqueValues,
						f => f.EntityPropertyName,
						f => f.Filterable,
						f => f.FromBaseType,
						f => f.Group,
						f => f.Hidden,
						f => f.Id,
						f => f.Indexed,
						f => f.IsModern,
						f => f.JsLink,
						f => f.NoCrawl,
						f => f.ODataEntitySet,
						f => f.ODataTypeName,
						f => f.PinnedToFiltersPane,
						f => f.ReadOnlyField,
						f => f.Required,
						f => f.Scope,
						f => f.SchemaXml,
						f => f.Sealed,
						f => f.Sortable,
						f => f.StaticName,
						f => f.Title,
						f => f.Type,
						f => f.TypeAsString,
						f => f.TypeDisplayName,
						f => f.TypeShortDescription,
						f => f.Version,
						f => f.ValidationFormula,
						f => f.ValidationMessage
					);
				}
			}
			context.Load(listItem);
			await context.ExecuteQueryAsync();
			return result;
		}

		private static bool IsEditableField(Field field)
		{
			// Hidden or read-only fields are excluded, as are fields of type Calculated, Computed
			// and File.
			if (field.Hidden || field.ReadOnlyField)
			{
				return false;
			}

			switch (field.TypeAsString)
			{
				case "Calculated":
				case "Computed":
				case "File":
					{
						return false;
					}
			}
			return true;
		}

		private static miveRenFileProperties CreateFileProperties(IDictionary<string, object> fieldValues, IList<Field> fields, string serverRelativeUrl)
		{
			var oldFilename = Path.GetFileName(serverRelativeUrl);
			// For example, "Report.docx" becomes "Report.pdf", and a name without an extension
			// just gets ".pdf" appended.
			var newFilename = Path.GetFileNameWithoutExtension(oldFilename) + ".pdf";
			// only include legacy file properties so older BLL files can process the message, start with an empty properties object
			miveRenFileProperties props = new miveRenFileProperties();
			foreach (var field in fields)
			{
				// Editable fields missing from the item's values add no property, so the result
				// can have fewer entries than fields.
				if (fieldValues.TryGetValue(field.InternalName, out var fieldValue))
				{
					var value = GetLegacyFieldValueString(fieldValue, field, oldFilename, newFilename);
					props.Add(new miveRenFileProperty
					{
						Name = field.InternalName,
						Value = value,
						Type = field.TypeAsString
					});
				}
			}
			return props;
		}

		private static string GetLegacyFieldValueString(object fieldValue, Field field, string oldFilename, string newFilename)
		{
			// A null value still yields a property, with a null Value.
			if (fieldValue == null)
			{
				return null;
			}

			if (fieldValue is FieldLookupValue fieldLookupValue)
			{
				// A lookup with id 5 and value "Finance" becomes "5;#Finance"; a multi-lookup
				// joins pairs, e.g. "5;#Finance;#7;#Legal".
				return $"{fieldLookupValue.LookupId};#{fieldLookupValue.LookupValue}";
			}

			if (fieldValue is FieldLookupValue[] lookupValues)
			{
				return string.Join(";#", lookupValues.Select(l => $"{l.LookupId};#{l.LookupValue}"));
			}

			// A string on a field that is not Choice falls through to the ToString and file name
			// replacement below.
			if (fieldValue is string s)
			{
				if (field.TypeAsString == "Choice")
				{
					return s;
				}
			}

			if (fieldValue is string[] strings)
			{
				return string.Join(";#", strings);
			}

			if (fieldValue is TaxonomyFieldValue taxonomyFieldValue)
			{
				// Terms are written as "Label|TermGuid", and collections join these with ";#".
				return $"{taxonomyFieldValue.Label}|{taxonomyFieldValue.TermGuid}";
			}

			if (fieldValue is TaxonomyFieldValueCollection taxonomyFieldValueCollection)
			{
				return string.Join(";#", taxonomyFieldValueCollection.Select(t => $"{t.Label}|{t.TermGuid}"));
			}

			if (fieldValue is FieldUrlValue fieldUrlValue)
			{
				if (!string.IsNullOrEmpty(fieldUrlValue.Description))
				{
					return $"{fieldUrlValue.Url}, {fieldUrlValue.Description}";
				}
				else
				{
					return fieldUrlValue.Url;
				}
			}

			if (fieldValue is DateTime dt)
			{
				// The "o" round-trip format keeps the full date, time and kind information.
				return dt.ToString("o");
			}

			if (fieldValue is bool b)
			{
				return b ? "1" : "0";
			}

			if (field.TypeAsString == "Number")
			{
				if (fieldValue is IFormattable formattable)
				{
					// The invariant culture keeps a period as the decimal separator whatever the
					// thread culture is.
					return formattable.ToString(null, CultureInfo.InvariantCulture);
				}
			}

			var ss = fieldValue.ToString();
			switch (field.TypeAsString)
			{
				case "Text":
				case "Note":
				case "URL":
					{
						// Every case-sensitive occurrence of the old name is replaced, e.g. "See
						// Report.docx" becomes "See Report.pdf".
						return ss.Replace(oldFilename, newFilename);
					}
			}
			return ss;
		}
	}
}
