/*
 * Reads the settings for saving an Outlook item from an XML string into a struct whose properties
 * can only be set inside it. FromXml parses the text once and fills each property from an
 * attribute of the first parameters element, converted to that property's type. The attachment
 * option goes through ParseEmailSaveOptions, and IgnoreSaveAttachmentOption is derived from the
 * loaded values.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.WPFExtensions.Outlook
{
	internal struct SaveEmailParameters
	{
		public string EmailTemporaryLocation { get; private set; }

		public string OutlookFormat { get; private set; }

		public string LorneLorAppDataLocation { get; private set; }

		public bool UseOutlookNamingConventionForMsgAttachments { get; private set; }

		public bool IsAutomaticFiling { get; private set; }

		public int ItemBulkCount { get; private set; }

		public int ItemIndex { get; private set; }

		public SaveAttachmentsOption SaveAttachmentsOption { get; private set; }

		/// <summary>
		/// True unless every condition holds: the option is not Never, filing is not automatic, the
		/// item is a message, and it is item 1 of a bulk of 1. With ItemBulkCount 3, for example,
		/// the option is ignored.
		/// </summary>
		public bool IgnoreSaveAttachmentOption =>
			this.SaveAttachmentsOption == SaveAttachmentsOption.Never ||
			this.IsAutomaticFiling ||
			!this.IsMessage ||
            this.ItemIndex != 1 ||
			this.ItemBulkCount != 1;

		public string CurrentUser { get; private set; }

		public bool IsMessage { get; private set; }

		public string OutlookNamespaceType { get; private set; }

		public string OutlookEntryId { get; private set; }

		public string OutlookStoreId { get; private set; }

		/// <summary>
		/// Looks in the first parameters element at any depth. A missing element, missing attribute
		/// or empty value becomes an empty string, which converts to string unchanged but makes
		/// Convert.ChangeType throw FormatException for bool or int.
		/// </summary>
		static T GetXmlParameterValue<T>(XDocument paramsXmlDoc, string attributeName)
		{
			var attributeValue = paramsXmlDoc
				.Descendants("parameters")
				.FirstOrDefault()?
				.Attributes(attributeName)
				.FirstOrDefault()?
				.Value;

			attributeValue = string.IsNullOrEmpty(attributeValue) ? string.Empty : attributeValue;

			return (T)Convert.ChangeType(attributeValue, typeof(T));
		}

		/// <summary>
		/// This Enum.TryParse overload is case-sensitive, so an empty, unknown or differently cased
		/// name falls back to Never.
		/// </summary>
		public static SaveAttachmentsOption ParseEmailSaveOptions(string value) =>
			!Enum.TryParse(value, out SaveAttachmentsOption result) ? SaveAttachmentsOption.Never : result;

		/// <summary>
		/// The setters are private, so properties are filled on this local copy before it is
		/// returned. XDocument.Parse throws on malformed XML.
		/// </summary>
		public static SaveEmailParameters FromXml(string xml)
		{
			var result = new SaveEmailParameters();

			var paramsXmlDoc = XDocument.Parse(xml);

			result.EmailTemporaryLocation = GetXmlParameterValue<string>(paramsXmlDoc, "emailTemporaryLocation");
			result.OutlookFormat = GetXmlParameterValue<string>(paramsXmlDoc, "outlookFormat");
			result.LorneLorAppDataLocation = GetXmlParameterValue<string>(paramsXmlDoc, "lorneLorAppDataLocation");
			result.UseOutlookNamingConventionForMsgAttachments = GetXmlParameterValue<bool>(paramsXmlDoc, "useOutlookNamingConventionForMsgAttachments");
			result.IsAutomaticFiling = GetXmlParameterValue<bool>(paramsXmlDoc, "isAutomaticFiling");
            result.ItemBulkCount = GetXmlParameterValue<int>(paramsXmlDoc, "itemBulkCount");
            result.ItemIndex = GetXmlParameterValue<int>(paramsXmlDoc, "itemIndex");
            // Read as a string first, so an absent value maps to Never instead of failing the
            // conversion.
            result.SaveAttachmentsOption = ParseEmailSaveOptions(GetXmlParameterValue<string>(paramsXmlDoc, "saveAttachmentType"));
			result.CurrentUser = GetXmlParameterValue<string>(paramsXmlDoc, "currentUser");
			result.IsMessage = GetXmlParameterValue<bool>(paramsXmlDoc, "isMessage");
			result.OutlookNamespaceType = GetXmlParameterValue<string>(paramsXmlDoc, "outlookNamespaceType");
			result.OutlookEntryId = GetXmlParameterValue<string>(paramsXmlDoc, "outlookEntryId");
			result.OutlookStoreId = GetXmlParameterValue<string>(paramsXmlDoc, "outlookStoreId");

			return result;
		}
	}
}
