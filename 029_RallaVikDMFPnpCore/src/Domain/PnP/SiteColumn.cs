/*
 * Maps a SharePoint "Field" XML element onto properties through XmlSerializer attributes, and adds
 * helpers that derive lookup keys and parse values from them. The upper-cased name and the
 * brace-free ID serve as case-insensitive keys for matching columns. For taxonomy columns, the
 * Default value is first stripped of its outer hashes and then split into a term order and a term
 * name. The term group comes from the TermSetId property inside the Customization element. Each
 * parsing helper rethrows any failure as an ApplicationException that names the column's ID and
 * Name.
 */
using RallaVik.DMF.PnpCore.Helpers;
using Microsoft.SharePoint.Client;
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
	/// <summary>
	/// Attributes missing from the XML leave bool properties false and Int32 properties 0, because
	/// the serializer only assigns what is present.
	/// </summary>
	[Serializable, XmlType(TypeName = "Field")]
	public class SiteColumn
	{
		[XmlAttribute(AttributeName = "Name")]
		public string Name { get; set; }

		/// <summary>
		/// Upper-casing gives a key for case-insensitive matching; a null Name throws a
		/// NullReferenceException here.
		/// </summary>
		public string Name_HashCode
		{
			get
			{
				return Name.ToUpper();
			}
		}

		[XmlAttribute(AttributeName = "ID")]
		public string ID { get; set; }

		public string GetIdMinusBraces()
		{
			string idMinusBraces = ID.Replace("{", string.Empty).Replace("}", string.Empty);
			return idMinusBraces;
		}

		/// <summary>
		/// For an ID of "{ab-1}", GetIdMinusBraces returns "ab-1" and this returns "AB-1", so
		/// braced and unbraced forms of the same ID compare equal.
		/// </summary>
		public string IdMinusBracesHashCode()
		{
			string pnpSiteColumnIdMinusBraces = GetIdMinusBraces();
			return pnpSiteColumnIdMinusBraces.ToUpper();
		}

		[XmlAttribute(AttributeName = "FromBaseType")]
		public bool FromBaseType { get; set; }

		[XmlAttribute(AttributeName = "Type")]
		public string Type { get; set; }

		public bool IsCalculated()
		{
			// The comparison ignores case, and a null or blank Type yields false rather than an
			// exception.
			return !String.IsNullOrWhiteSpace(Type) && Type.Equals("Calculated", StringComparison.OrdinalIgnoreCase);
		}

		public bool IsTaxonomy()
		{
			return !String.IsNullOrWhiteSpace(Type) && (Type.Equals("TaxonomyFieldType", StringComparison.OrdinalIgnoreCase) || Type.Equals("TaxonomyFieldTypeMulti", StringComparison.OrdinalIgnoreCase));
		}

		[XmlAttribute(AttributeName = "DisplayName")]
		public string DisplayName { get; set; }

		[XmlAttribute(AttributeName = "List")]
		public string ListReference { get; set; }

		[XmlAttribute(AttributeName = "WebId")]
		public string WebId { get; set; }

		[XmlAttribute(AttributeName = "ShowField")]
		public string ShowField { get; set; }

		[XmlAttribute(AttributeName = "Required")]
		public bool Required { get; set; }

		[XmlAttribute(AttributeName = "Indexed")]
		public bool Indexed { get; set; }

		[XmlAttribute(AttributeName = "MaxLength")]
		public Int32 MaxLength { get; set; }

		[XmlAttribute(AttributeName = "Group")]
		public string Group { get; set; }

		[XmlAttribute(AttributeName = "Format")]
		public string Format { get; set; }

		[XmlAttribute(AttributeName = "EnforceUniqueValues")]
		public bool EnforceUniqueValues { get; set; }

		[XmlAttribute(AttributeName = "FillInChoice")]
		public bool FillInChoice { get; set; }

		[XmlAttribute(AttributeName = "StaticName")]
		public string StaticName { get; set; }

		[XmlAttribute(AttributeName = "ShowInNewForm")]
		public bool ShowInNewForm { get; set; }

		[XmlAttribute(AttributeName = "ShowInDisplayForm")]
		public bool ShowInDisplayForm { get; set; }

		[XmlAttribute(AttributeName = "ShowInFileDlg")]
		public bool ShowInFileDlg { get; set; }

		[XmlAttribute(AttributeName = "ShowInEditForm")]
		public bool ShowInEditForm { get; set; }

		/// <summary>
		/// The ID of the site column in the Content Type Hub that this site column was cloned from.
		/// </summary>
		[XmlAttribute(AttributeName = "SourceID")]
		public string SourceID { get; set; }

		[XmlAttribute(AttributeName = "AllowDeletion")]
		public bool AllowDeletion { get; set; }

		[XmlAttribute(AttributeName = "Hidden")]
		public bool Hidden { get; set; }

		[XmlAttribute(AttributeName = "CanToggleHidden")]
		public bool CanToggleHidden { get; set; }

		[XmlElement(ElementName = "Formula")]
		public string Formula { get; set; }

		/// <summary>
		/// A whitespace-only Default counts as having no default.
		/// </summary>
		public bool HasDefaultValue()
		{
			return !string.IsNullOrWhiteSpace(Default);
		}

		[XmlElement(ElementName = "Default")]
		public string Default { get; set; }

		/// <summary>
		///     #0;#Example Term|ce25c07b-fdc8-4ab7-9f79-b1d8b59a958d#
		///     becomes
		///     0;#Example Term|ce25c07b-fdc8-4ab7-9f79-b1d8b59a958d
		/// </summary>
		public string GetDefaultValueMinusHashTags()
		{
			try
			{
				// Only taxonomy columns use the hash-wrapped default format, so every other type
				// is rejected before parsing.
				if (!IsTaxonomy())
				{
					throw new ApplicationException("Site Column is not of type 'TaxonomyFieldType' or 'TaxonomyFieldTypeMulti'.");
				}

				int leadingHashTagIndex = Default.IndexOf('#');
				int trailingHashTagIndex = Default.LastIndexOf('#');
				// The first '#' must sit at index 0 and the last at the final index;
				// "#3;#Finance|x#" passes, while "3;#Finance|x" fails because its first '#' is at
				// index 2.
				if (leadingHashTagIndex != 0 || trailingHashTagIndex != (Default.Length - 1))
				{
					throw new ApplicationException("The default value '" + Default + "' is missing the prefix and suffix hashes '#'.");
				}
				// This drops the first and last characters, so "#3;#Finance|x#" becomes
				// "3;#Finance|x". A lone "#" passes the check above but fails here, since the
				// length would be -1.
				string defaultValueMinusHashTags = Default.Substring(startIndex: 1, length: Default.Length - 2);
				return defaultValueMinusHashTags;
			}
			catch (Exception ex)
			{
				// A null Default also ends up here, as a NullReferenceException; only the message
				// of the inner exception is kept.
				throw new ApplicationException("SiteColumn.GetDefaultValue_MinusHashTags for site column with id of '" + ID + "' and name of '" + Name + "' failed. " + ex.Message);
			}
		}

		/// <summary>
		///     0;#Example Term|ce25c07b-fdc8-4ab7-9f79-b1d8b59a958d
		///     becomes
		///     Example Term
		/// </summary>
		public string GetDefaultValueTermName()
		{
			string defaultValueMinusHash;
			try
			{
				defaultValueMinusHash = GetDefaultValueMinusHashTags();
				int customPropertiesLeadingHashTagIndex = defaultValueMinusHash.IndexOf('#');

				int customPropertiesTrailingHashTagIndex = defaultValueMinusHash.IndexOf('|');
				// The value is rejected if '#' or '|' is missing, or if the '|' comes before the
				// '#'.
				if (customPropertiesLeadingHashTagIndex < 0 || customPropertiesTrailingHashTagIndex < 0 || customPropertiesTrailingHashTagIndex < customPropertiesLeadingHashTagIndex)
				{
					throw new ApplicationException("The default value '" + defaultValueMinusHash + "' for the taxonomy site column with name '" + Name + "' is invalid.");
				}
				// In "3;#Finance|x", '#' is at 2 and '|' at 10, so Substring(3, 7) yields
				// "Finance".
				string termName = defaultValueMinusHash.Substring(customPropertiesLeadingHashTagIndex + 1, customPropertiesTrailingHashTagIndex - customPropertiesLeadingHashTagIndex - 1);
				return termName;
			}
			catch (Exception ex)
			{
				// Failures from GetDefaultValueMinusHashTags arrive already wrapped, so their
				// message carries both method prefixes.
				throw new ApplicationException("SiteColumn.GetDefaultValue_TermName for site column with id of '" + ID + "' and name of '" + Name + "' failed. " + ex.Message);
			}
		}

		/// <summary>
		///     0;#Example Term|ce25c07b-fdc8-4ab7-9f79-b1d8b59a958d
		///     becomes
		///     0
		/// </summary>
		public string GetDefaultValueTermOrder()
		{
			string defaultValueMinusHashTags;
			try
			{
				defaultValueMinusHashTags = GetDefaultValueMinusHashTags();
				int forwardSlashIndex = defaultValueMinusHashTags.IndexOf(';');
				// The ';' must have at least one character before it; in "3;#Finance|x" it is at
				// index 1, so the order is "3".
				if (forwardSlashIndex < 1)
				{
					throw new InvalidOperationException("The default value '" + Default + "' for the taxonomy site column with name '" + Name + "' is invalid.");
				}
				string termOrder = defaultValueMinusHashTags.Substring(0, forwardSlashIndex);
				return termOrder;
			}
			catch (Exception ex)
			{
				// Unlike the sibling methods, this message embeds the inner exception's full
				// ToString text, not only its Message.
				throw new ApplicationException(string.Format("SiteColumn.GetDefaultValue_TermOrder for site column with id of '{0}' and name of '{1}' failed. {2}", ID, Name, ex));
			}
		}

		[XmlArray(ElementName = "CHOICES")]
		[XmlArrayItem(ElementName = "CHOICE")]
		public string[] Choices { get; set; }

		[XmlElement(ElementName = "Customization")]
		public TaxonomyPropertyCollection TaxonomyPropertyCollection { get; set; }

		public SiteColumnTermGroup GetTermGroup()
		{
			try
			{
				if (!IsTaxonomy())
				{
					throw new ApplicationException("Site Column is not of type 'TaxonomyFieldType' or 'TaxonomyFieldTypeMulti'.");
				}

				// An empty list is reported explicitly; a missing Customization element or
				// Properties list fails with a null reference and is wrapped below.
				if (TaxonomyPropertyCollection.Properties.Count == 0)
				{
					throw new ApplicationException("There are no taxonomy properties defined.");
				}

				// The first property named TermSetId wins, and any later ones are ignored.
				foreach (TaxonomyProperty property in TaxonomyPropertyCollection.Properties)
				{
					/* We only care about the TermSetId element */
					if (property.Is_TermSetId())
					{
						return property.Get_TermGroup();
					}
				}

				throw new ApplicationException("Taxonomy properties are missing the TermSetId property.");
			}
			catch (Exception ex)
			{
				throw new ApplicationException("SiteColumn.Get_TermGroup for site column with id of '" + ID + "' and name of '" + Name + "' failed. " + ex.Message);
			}
		}
	}
}
