/*
 * Describes a list or library, built either from an XML node's attributes or by deserializing its
 * data contract. The XML constructor takes the owning web and site identity, then reads each
 * attribute through TryGetXmlAttributeValue, which matches three casings of a name, and falls back
 * to defaults when one is missing. Older ISPList names and legacy contract members are mapped onto
 * the current properties, and field lookups go through the Fields collection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.Extensibility;
using System.Xml;
using System.Runtime.Serialization;
using System.Globalization;
using RallaVik.SharePoint.Types;


namespace RallaVik.DMF.SharePointArtifacts
{
	[DataContract]
	public class miveRenList : miveRenArtifact,ImvSpList,ISPList,ImvSPList
	{
		[DataMember]
		public Guid SiteID { get;set; }

		[DataMember]
		public Guid WebID { get; set; }

		[DataMember]
		public long Children { get; set; }

		[DataMember]
		public bool IsPictureLibrary { get; set; }

		[DataMember]
		public String WebUrl { get; set; }

		[DataMember]
		public bool HasMetadataNavigation { get; set; }

		[DataMember]
		public bool HideFoldersNode { get; set; }

		[DataMember] 
		public bool HasKeyFilters { get; set; }

		[DataMember]
		public bool HasDocumentSetContentType { get; set; }

		[DataMember]
		public bool EnableFolderCreation { get; set; }

		[DataMember] 
		public string ChangeToken { get; set; }

		[IgnoreDataMember]
		public bool CanAdd { get { return (this.EffectiveBasePermissions & SPBasePermissions.AddListItems) == SPBasePermissions.AddListItems; } }
		
		/// <summary>
		/// Reads the legacy "_CanAdd" member: a true value ORs AddListItems into the permissions,
		/// while false or missing leaves them alone; the null getter keeps it out of new output.
		/// </summary>
		[Obsolete("Only present for backwards compatibility, use Readonly CanAdd which pulls it's value from the EffectiveBasePermissions", true)]
		[DataMember(EmitDefaultValue = false, Name = "_CanAdd")]
		private bool? CanAddOld
		{
			get { return null; }
			set
			{
				if (value.HasValue && value.Value)
					this.EffectiveBasePermissions |= SPBasePermissions.AddListItems;
			}
		}

		[DataMember]
		public int BaseTemplate { get; set; }

		[DataMember]
		public bool EnableMinorVersion { get; set; }

		[DataMember]
		public bool EnableModeration { get; set; }

		[DataMember]
		public bool EnableVersioning { get; set; }

		[DataMember]
		public int ItemCount { get; set; }

		// Naming it HasRequireCheckout so that it doesn't clash with RequireCheckout since the data contract serialization and deserialization happens case insensitive.
		[DataMember(EmitDefaultValue = false, Name="RequireCheckout")] 
		public bool? HasRequireCheckout { get; set; }

		[IgnoreDataMember]
		public bool RequireCheckout
		{
			// A missing member deserializes as null and reads as false; an assigned false is still
			// written, since only null is omitted.
			get { return HasRequireCheckout ?? false; }
			set { HasRequireCheckout = value; }
		}

		[DataMember(EmitDefaultValue = false)]
		public string DefaultViewTitle { get; set; }

		#region Obsolete
		/// <summary>
		/// These alias current properties to satisfy ISPList; error-level Obsolete blocks direct
		/// use, yet calls made through the interface still reach them.
		/// </summary>
		[Obsolete("Use ID",true)]
		[IgnoreDataMember]
		public Guid Id
		{
			get { return ID; }
			set { ID = value; }
		}
		[Obsolete("Use FullPathString",true)]
		[IgnoreDataMember]
		public string ListUrl
		{
			get { return FullPathString; }
			set { FullPathString = value; }
		}
		[Obsolete("Use DisplayText",true)]
		[IgnoreDataMember]
		public string Name
		{
			get { return DisplayText; }
			set { DisplayText = value; }
		}
		[Obsolete("Use WebUrl", true)]
		[IgnoreDataMember]
		public string ParentWebURL
		{
			get { return WebUrl; }
			set { WebUrl = value; }
		}
		[Obsolete("Use DisplayText",true)]
		[IgnoreDataMember]
		public string Title
		{
			get { return DisplayText; }
			set { DisplayText = value; }
		}
		[Obsolete("Use WebID", true)]
		[IgnoreDataMember]
		public Guid webID
		{
			get { return WebID; }
			set { WebID = value; }
		}
		#endregion

		[IgnoreDataMember]
		public string WebServerRelativeURL
		{
			get
			{
				return string.IsNullOrWhiteSpace(WebUrl) ? String.Empty : new Uri(WebUrl).LocalPath;
			}
		}

		/// <summary>
		/// Fills Fields from older data that used the "_Fields" name; a null value leaves Fields
		/// untouched.
		/// </summary>
		[Obsolete("Only here for loading older XML where _Fields was serialized and not Fields.",true)]
		[DataMember(EmitDefaultValue = false, Name = "_Fields")]
		private miveRenFieldCollection FieldsOld
		{
			get { return Fields; }
			set { if (value != null) Fields = value; }
		}

		[DataMember(EmitDefaultValue = false, Name = "Fields")]
		public miveRenFieldCollection Fields { get; set; }

		#region ISPLITE Interface Stuff
		ISPFieldCollection ISPList.Fields
		{
			get { return this.Fields; }
		}
		#endregion

		public miveRenList()
			: base()
		{ }

		/// <summary>
		/// A web passes its own ID as the web ID.
		/// </summary>
		public miveRenList(XmlNode nd, miveRenWeb parentweb)
			:this(nd, parentweb.ID, parentweb.SiteID,parentweb.FullPathString)
		{
		}//End Constructor

		/// <summary>
		/// A site passes its root web ID and its own URL as the web identity.
		/// </summary>
		public miveRenList(XmlNode nd, miveRenSite parentSite)
			:this(nd, parentSite.RootWebID, parentSite.ID, parentSite.FullPathString)
		{
		}//End Constructor

		public miveRenList(XmlNode nd, Guid webId, Guid siteId, string webUrl)
			: this()
		{
			WebUrl = webUrl;
			WebID = webId;
			SiteID = siteId;

			XmlAttributeCollection xac = nd.Attributes;
			// A node without attributes leaves everything but web URL, web ID and site ID at their
			// defaults.
			if (xac == null)
				return;

			string temp;
			temp = TryGetXmlAttributeValue(xac, "BaseTemplate", out temp) ? temp : String.Empty;
			int bt;
			// A numeric value is used as is, with 109 marking a picture library; the text
			// "PictureLibrary" maps to 109; anything else, including a missing attribute read as
			// empty, falls back to 101.
			if (int.TryParse(temp, NumberStyles.Integer, CultureInfo.InvariantCulture, out bt))
			{
				BaseTemplate = bt;
				IsPictureLibrary = bt == 109;
			}
			else if (temp == "PictureLibrary")
			{
				BaseTemplate = 109;
				IsPictureLibrary = true;
			}
			else
			{
				IsPictureLibrary = false;
				BaseTemplate = 101;
			}

			if (TryGetXmlAttributeValue(xac, "Title", out temp))
				DisplayText = temp;

			Guid id;
			// An unparsable Id or Children value leaves that property at its default.
			if (TryGetXmlAttributeValue(xac, "Id", out temp) && Guid.TryParse(temp, out id))
				ID = id;

			long count;
			if (TryGetXmlAttributeValue(xac, "Children", out temp) && long.TryParse(temp, out count))
				Children = count;

			bool metadataNav = false;
			bool hideFoldersNode = false;
			bool hasDocumentSetContentType = false;
			ulong effectivePermissions;
			bool addPermission = false;
			
			if (TryGetXmlAttributeValue(xac, "AbsUrl", out temp))
			{
				// AbsUrl must be absolute or the Uri constructor throws; the rebuilt path drops
				// query and fragment, as EnsureFullPathString does.
				var fullPath = new Uri(temp);
				FullPathString = fullPath.GetLeftPart(UriPartial.Authority).TrimEnd('/') + fullPath.LocalPath;
			}
			if (TryGetXmlAttributeValue(xac, "Description", out temp))
				Description = temp;
			// Each flag is true only when its attribute exists, is non-empty, parses with
			// bool.TryParse and is true; "TRUE" counts, "1" does not.
			HasMetadataNavigation = TryGetXmlAttributeValue(xac, "MetadataNav", out temp) && !String.IsNullOrEmpty(temp) && bool.TryParse(temp, out metadataNav) && metadataNav;
			HideFoldersNode = TryGetXmlAttributeValue(xac, "HideFoldersNode", out temp) && !String.IsNullOrEmpty(temp) && bool.TryParse(temp, out hideFoldersNode) && hideFoldersNode;
			if (TryGetXmlAttributeValue(xac, "ChToken", out temp) && !String.IsNullOrEmpty(temp))
				ChangeToken = temp;
			HasDocumentSetContentType = TryGetXmlAttributeValue(xac, "HasDocumentSetContentType", out temp) && !String.IsNullOrEmpty(temp) && bool.TryParse(temp, out hasDocumentSetContentType) && hasDocumentSetContentType;
			if (TryGetXmlAttributeValue(xac, "DefaultView", out temp) && !String.IsNullOrEmpty(temp))
				DefaultViewTitle = temp;

			// A missing or unparsable mask falls back to long.MaxValue, so every bit except the
			// top one is set; a parsed mask is used as is.
			EffectiveBasePermissions = (SPBasePermissions)(TryGetXmlAttributeValue(xac, "EffectivePermissions", out temp) && ulong.TryParse(temp, out effectivePermissions) ? effectivePermissions : long.MaxValue);
			
			// Add="true" grants AddListItems on top of whatever mask was read, so CanAdd becomes
			// true.
			if (TryGetXmlAttributeValue(xac, "Add", out temp) && bool.TryParse(temp, out addPermission) && addPermission)
				this.EffectiveBasePermissions |= SPBasePermissions.AddListItems;
			
			// A missing attribute means true; a present one goes through Convert.ToBoolean, which
			// throws FormatException on empty or non-boolean text.
			EnableFolderCreation = !TryGetXmlAttributeValue(xac, "EnableFolderCreation", out temp) || Convert.ToBoolean(temp);
		}//End Constructor
		
		/// <summary>
		/// Tries the key as given, then all-lowercase, then all-uppercase, and returns the first
		/// hit: "BaseTemplate" also matches "basetemplate" and "BASETEMPLATE" but not
		/// "baseTemplate". A blank key or no match returns false with an empty value.
		/// </summary>
		private static bool TryGetXmlAttributeValue(XmlNamedNodeMap attributes, string key, out string value)
		{
			value = String.Empty;

			if (String.IsNullOrWhiteSpace(key))
				return false;

			var keys = new[] { key, key.ToLowerInvariant(), key.ToUpperInvariant() };

			foreach (var k in keys)
			{
				var attrVal = attributes.GetNamedItem(k);
				if (attrVal == null)
					continue;

				value = attrVal.Value ?? "";
				return true;
			}

			return false;
		}

		/// <summary>
		/// This gets the internal name based on the display name.
		/// </summary>
		/// <param name="displayName"></param>
		/// <returns></returns>
		public string GetInternalFieldName(string displayName)
		{
			// Null when Fields is null or no field has that display name.
			return Fields?.GetFieldByDisplayName(displayName)?.InternalName;
		}

		public string GetFieldSchemaXml(string internalFieldName)
		{
			try
			{
				// Matches the internal name case-insensitively and returns SchemaXml when set,
				// else Xml, else empty; a null Fields collection, no match, or any exception also
				// yields an empty string.
				List<miveRenField> fields = Fields?.ToList() ?? new List<miveRenField>();

				if (!fields.Exists(f=> string.Equals(f.InternalName, internalFieldName, StringComparison.OrdinalIgnoreCase)))
					return string.Empty;
				
				miveRenField f = fields.Find(f2 => f2.InternalName.Equals(internalFieldName, StringComparison.OrdinalIgnoreCase));
				
				if (f == null)
					return string.Empty;

				if (!string.IsNullOrEmpty(f.SchemaXml))
					return f.SchemaXml;
				
				return string.IsNullOrEmpty(f.Xml) ? string.Empty : f.Xml;
			}
			catch
			{
				return string.Empty;
			}
		}
	}//End Class
}//End Namespace
