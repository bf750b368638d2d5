using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Helpers;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
	/// <summary>
	/// List instance in the PnP 2018/05 provisioning schema namespace. Views are read without a
	/// namespace.
	/// </summary>
	[Serializable, XmlType(TypeName = "ListInstance", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
	public class SiteList : IValidation
	{
		/// <summary>
		/// Checkout Item On Use, or Force Check-Out?
		/// </summary>
		public bool ForceCheckout { get; set; }

		[XmlAttribute(AttributeName = "Title")]
		public string Title { get; set; }

		[XmlAttribute(AttributeName = "Description")]
		public string Description { get; set; } = String.Empty;

		public bool HasDescription()
		{
			return !string.IsNullOrWhiteSpace(Description);
		}

		[XmlAttribute(AttributeName = "DocumentTemplate")]
		public string DocumentTemplate { get; set; }

		public bool HasDocumentTemplate()
		{
			return !string.IsNullOrWhiteSpace(DocumentTemplate);
		}

		[XmlAttribute(AttributeName = "TemplateType")]
		public string TemplateType { get; set; }

		public bool ContainsTemplateTypeHashTag()
		{
			// True while TemplateType still holds the LIST_TEMPLATE_TYPE token text. A null value
			// yields false.
			return TemplateType?.Contains("LIST_TEMPLATE_TYPE") ?? false;
		}

		public Int32 GetTemplateTypeInt()
		{
			// Only a plain integer is accepted. Unreplaced token text or a blank value throws
			// here, and IsValid relies on that.
			if (Int32.TryParse(TemplateType, out int templateTypeOut))
			{
				return templateTypeOut;
			}
			else
			{
				throw new ProvisioningException("Template type of '" + TemplateType + "' is invalid in the list definition.");
			}
		}

		[XmlAttribute(AttributeName = "Url")]
		public string Url { get; set; }

		[XmlAttribute(AttributeName = "EnableVersioning")]
		public bool EnableVersioning { get; set; }

		[XmlAttribute(AttributeName = "MinorVersionLimit")]
		public Int32 MinorVersionLimit { get; set; }

		[XmlAttribute(AttributeName = "MaxVersionLimit")]
		public Int32 MaxVersionLimit { get; set; }

		/// <summary>
		///     Flag that indicates whether to track draft versions on the list.
		///     In SharePoint 2013, the drafts can be hidden or visible to other users based on draft item security, in SharePoint 2010 drafts are hidden in all cases from users without edit rights.
		/// </summary>
		[XmlAttribute(AttributeName = "DraftVersionVisibility")]
		public Int32 DraftVersionVisibility { get; set; }

		/// <summary>
		///     Flag that indicates whether content type management is enabled for the list.
		///     This has to be true if the ContentTypeBindings element is populated.
		/// </summary>
		[XmlAttribute(AttributeName = "ContentTypesEnabled")]
		public bool ContentTypesEnabled { get; set; }

		/// <summary>
		///     Defines binding between content types and list.
		/// </summary>
		[XmlArray(ElementName = "ContentTypeBindings")]
		[XmlArrayItem(ElementName = "ContentTypeBinding")]
		public List<ContentTypeBinding> ContentTypeBindings { get; set; } = new List<ContentTypeBinding>();

		/// <summary>
		///     Indicates whether users can attach files to list items.
		/// </summary>
		[XmlAttribute(AttributeName = "EnableAttachments")]
		public bool EnableAttachments { get; set; }

		[XmlAttribute(AttributeName = "DefaultDisplayFormUrl")]
		public string DefaultDisplayFormUrl { get; set; }

		[XmlAttribute(AttributeName = "DefaultEditFormUrl")]
		public string DefaultEditFormUrl { get; set; }

		[XmlAttribute(AttributeName = "DefaultNewFormUrl")]
		public string DefaultNewFormUrl { get; set; }

		[XmlAttribute(AttributeName = "ImageUrl")]
		public string ImageUrl { get; set; }

		[XmlAttribute(AttributeName = "IsApplicationList")]
		public bool IsApplicationList { get; set; }

		/// <summary>
		///     Defines the validation formula on the root folder.
		/// </summary>
		[XmlAttribute(AttributeName = "ValidationFormula")]
		public string ValidationFormula { get; set; }

		[XmlAttribute(AttributeName = "RemoveExistingContentTypes")]
		public bool RemoveExistingContentTypes { get; set; }

		/// <summary>
		///     Defines a view for this particular list
		/// </summary>
		[XmlArray(ElementName = "Views")]
		[XmlArrayItem(ElementName = "View", Namespace = "")]
		public List<SiteListView> ListViews { get; set; } = new List<SiteListView>();

		/// <summary>
		///     Defines the how site columns are referenced on this list instance.
		/// </summary>
		[XmlArray(ElementName = "FieldRefs", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
		[XmlArrayItem(ElementName = "FieldRef", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
		public List<SiteListFieldRef> FieldRefs { get; set; } = new List<SiteListFieldRef>();

		/// <summary>
		///     Collection of default values for the fields. These are used when creating a new item.
		/// </summary>
		[XmlArray(ElementName = "FieldDefaults", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
		[XmlArrayItem(ElementName = "FieldDefault", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
		public List<SiteList_FieldDefaults> FieldDefaults { get; set; } = new List<SiteList_FieldDefaults>();

		/// <summary>
		/// Overwrites the title, description, template type and url segment with the package
		/// configuration values. DocumentTemplate keeps its own value, with only the
		/// LIST_URL_SEGMENT_NAME key replaced.
		/// </summary>
		internal void Merge(GenericSiteList genericSiteList)
		{
			Description = genericSiteList.Description;
			TemplateType = genericSiteList.TemplateType;
			Title = genericSiteList.Title;
			/* Url is not the entire url, only the url segment. The package configuration declares the url segment. */
			Url = genericSiteList.UrlSegment;
			// Skipping blank values keeps Replace from being called on null.
			if (!string.IsNullOrWhiteSpace(DocumentTemplate))
			{
				DocumentTemplate = DocumentTemplate.Replace(TemplateParameters.Generate_Constructed_Key("LIST_URL_SEGMENT_NAME"), genericSiteList.UrlSegment);
			}
		}

		public bool IsValid(out string validationMessages)
		{
			StringBuilder stringBuilder = new StringBuilder();

			// A single binding is allowed with content types disabled. Two or more require
			// ContentTypesEnabled.
			if (ContentTypeBindings.Count > 1 && !ContentTypesEnabled)
			{
				stringBuilder.AppendLine("ContentTypesEnabled is set to false for a list that contains multiple content types");
			}

			// The parse error is collected, not thrown, so all problems are reported in one
			// message.
			try
			{
				GetTemplateTypeInt();
			}
			catch (Exception e)
			{
				stringBuilder.AppendLine(e.Message);
			}

			validationMessages = stringBuilder.ToString();

			// Valid only when nothing was appended. In that case validationMessages is empty.
			if (stringBuilder.Length > 0)
			{
				return false;
			}
			return true;
		}
	}

	[Serializable]
	public class SiteListFieldRef
	{
		[XmlAttribute(AttributeName = "ID")]
		public string ID { get; set; }

		public Guid GetId()
		{
			// Guid.TryParse accepts the ID with or without braces. Anything else throws
			// ProvisioningException.
			if (Guid.TryParse(ID, out Guid idOut))
			{
				return idOut;
			}
			else
			{
				throw new ProvisioningException("The site list FieldRef with ID of '" + ID + "' in PnP is invalid");
			}
		}
		
		[XmlAttribute(AttributeName = "Name")]
		public string Name { get; set; }

		public string NameHashCode
		{
			get
			{
				// Throws if Name is null.
				return Name.ToUpper();
			}
		}

		[XmlAttribute(AttributeName = "Hidden")]
		public bool Hidden { get; set; }

		[XmlAttribute(AttributeName = "Required")]
		public bool Required { get; set; }

		/// <summary>
		/// The display name of the column.
		/// </summary>
		[XmlAttribute(AttributeName = "DisplayName")]
		public string DisplayName { get; set; }

		public bool HasDisplayName()
		{
			return !string.IsNullOrWhiteSpace(DisplayName);
		}
	}

	[Serializable]
	public class SiteList_FieldDefaults
	{
		/// <summary>
		/// Gets/sets the Field Name
		/// </summary>
		[XmlAttribute(AttributeName = "FieldName")]
		public string Name { get; set; }

		public string Name_HashCode
		{
			get
			{
				return Name.ToUpper();
			}
		}

		/// <summary>
		/// The default value is the text content of the FieldDefault element.
		/// </summary>
		[XmlText]
		public string Value { get; set; }
	}

	/// <summary>
	/// Defines binding between content types and list instance.
	/// </summary>
	[Serializable, XmlType(TypeName = "ContentTypeBinding", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
    public class ContentTypeBinding
	{
		/// <summary>
		/// Content type id.
		/// </summary>
		/// <remarks>
		/// Must be a published content type in the content type gallery.
		/// </remarks>
		[XmlAttribute(AttributeName = "ContentTypeID")]
		public string ContentTypeID { get; set; }

		/// <summary>
		/// Flag that indicated whether or not to make the content type that is defined in ContentTypeID the default content type for the list.
		/// </summary>
		[XmlAttribute(AttributeName = "Default")]
		public Boolean IsDefault { get; set; }
	}

	/// <summary>
	/// Model View defined by a Schema.xml
	/// </summary>
	[Serializable, XmlType(TypeName = "View", Namespace = "")]
	public class SiteListView
	{
		/// <summary>
		/// The name of a view.
		/// </summary>
		[XmlAttribute(AttributeName = "Name")]
		public string Name { get; set; }

		[XmlAttribute(AttributeName = "DefaultView")]
		public bool IsDefaultView { get; set; }

		[XmlAttribute(AttributeName = "MobileView")]
		public bool IsMobileView { get; set; }

		[XmlAttribute(AttributeName = "MobileDefaultView")]
		public bool IsMobileDefaultView { get; set; }

		/// <summary>
		/// Html is used when the Type attribute is absent.
		/// </summary>
		private ViewType _listType = ViewType.Html;

		[XmlAttribute(AttributeName = "Type")]
		public ViewType ViewType
		{
			get
			{
				return _listType;
			}
			set
			{
				// A calendar view is stored as Calendar | Recurrence, so comparing the getter's
				// result with ViewType.Calendar alone is false.
				if (value == ViewType.Calendar)
				{
					_listType = ViewType.Calendar | ViewType.Recurrence;
				}
				else
				{
					_listType = value;
				}
			}
		}

		[XmlAttribute(AttributeName = "Scope")]
		public ViewScope ViewScope { get; set; }

		[XmlAttribute(AttributeName = "DisplayName")]
		public string DisplayName { get; set; }

		[XmlAttribute(AttributeName = "Url")]
		public string Url { get; set; }

		[XmlAttribute(AttributeName = "Level")]
		public Int32 Level { get; set; }

		[XmlAttribute(AttributeName = "BaseViewID")]
		public Int32 BaseViewID { get; set; }

		[XmlAttribute(AttributeName = "ContentTypeID")]
		public string ContentTypeID { get; set; }

		public bool HasContentTypeId()
		{
			return !string.IsNullOrWhiteSpace(ContentTypeID);
		}
		
		public string GetContentTypeIdHashCode()
		{
			// Throws if ContentTypeID is null. Check HasContentTypeId first.
			return ContentTypeID.ToUpper();
		}

		[XmlAttribute(AttributeName = "DefaultViewForContentType")]
		public bool DefaultViewForContentType { get; set; }

		[XmlAttribute(AttributeName = "ImageUrl")]
		public string ImageUrl { get; set; }

		/// <remarks>
		/// Sub-element/child nodes not declared here. The inner XML is transformed into 'SiteListViewInner' class.
		/// </remarks>
		[XmlAnyElement]
		public XmlNode[] ChildXmlNodes { get; set; }

		public SiteListViewInner GetInnerViewProperties()
		{
			try
			{
				StringBuilder sb = new StringBuilder();
				// The child nodes have no common root, so they are wrapped in a SiteListViewInner
				// element to form one document for deserialising.
				sb.Append("<" + SiteListViewInner.SiteListViewInnerElementName + ">");

				// Throws when the view has no child elements and ChildXmlNodes is null. The catch
				// below wraps that too.
				foreach (XmlNode xmlNode in ChildXmlNodes)
				{
					sb.Append(xmlNode.OuterXml);
				}

				sb.Append("</" + SiteListViewInner.SiteListViewInnerElementName + ">");
				SiteListViewInner deserializedSiteListView = DeserialisationHelper.DeserialiseString<SiteListViewInner>(sb.ToString(), false, false, null, true);
				return deserializedSiteListView;
			}
			catch (Exception ex)
			{
				// The original exception is kept as the inner exception.
				throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + " failed to deserialise the inner list view properties. " + ex.Message, ex);
			}
		}

		public string GetListViewUnstandardisedXml()
		{
			StringBuilder sb = new StringBuilder();

			// Joins the outer XML of all child nodes with no wrapper element. Throws if
			// ChildXmlNodes is null.
			foreach (XmlNode xmlNode in ChildXmlNodes)
			{
				sb.Append(xmlNode.OuterXml);
			}

			string unstandardised = sb.ToString().UnstandardiseXml();
			return unstandardised;
		}
	}

	/// <summary>
	/// Inner XML of a 'View' on a SiteList.
	/// </summary>
	/// <remarks>
	/// Generic name of the class in view of possibilities of sharing the class for other properties.
	/// </remarks>
	[Serializable, XmlType(TypeName = "SiteListViewInner", Namespace = "")]
	public class SiteListViewInner
	{
		/// <summary>
		/// Matches this class's XmlType name. GetInnerViewProperties uses it as the wrapper element
		/// around a view's child nodes.
		/// </summary>
		public const string SiteListViewInnerElementName = "SiteListViewInner";

		[XmlAnyElement(Name = "Query")]
		public XmlNode Query { get; set; }

		public string GetQueryUnstandarisedXml()
		{
			// Throws when the view has no Query element.
			string unstandarised = Query.InnerXml.UnstandardiseXml();
			return unstandarised;
		}

		public string[] ViewFieldsFiltered(FieldCollection listFields, PackageContext packageContext, string viewTitle)
		{
			// This query is deferred. Each Count() and the final ToArray() re-evaluate it,
			// including the lookup against listFields once the filter is added.
			IEnumerable<string> viewFieldNames = ViewFields.Select(viewField => viewField.Name);
			Int32 beforeValues = viewFieldNames.Count();

			// A null listFields turns off filtering, and then every view field name is returned.
			if (listFields != null)
			{
				/* Making sure the view fields actually exist in the target list. */
				IQueryable<string> existingFields = listFields.Select(f => f.InternalName.ToUpper());
				// The comparison is case-insensitive through upper-casing both sides. The fields
				// in listFields must have InternalName loaded.
				viewFieldNames = viewFieldNames.Where(name => existingFields.Contains(name.ToUpper()));
			}

			// For example, 8 names before and 6 after logs "Filtered out '2'". packageContext is
			// only used on this path.
			if (beforeValues > viewFieldNames.Count())
			{
				packageContext.DiagnosticsAppendLineIndented($"{MethodBase.GetCurrentMethod().Name}:ViewFieldsFiltered:FilteredOutFields:Filtered out '{beforeValues - viewFieldNames.Count()}' fields from '{viewTitle}' view.");
			}
			return viewFieldNames.ToArray();
		}

		/// <summary>
		///     Number of items to display in a list view.
		/// </summary>
		[XmlElement(ElementName = "RowLimit")]
		public SiteListViewInnerRowLimit RowLimit { get; set; }

		[XmlElement(ElementName = "Aggregations")]
		public SiteListViewInnerAggregations Aggregations { get; set; }

		public bool HasAggregation()
		{
			// False when Aggregations is absent or its Value is blank.
			return Aggregations != null && !string.IsNullOrWhiteSpace(Aggregations.Value);
		}

		[XmlElement(ElementName = "JSLink")]
		public string JSLink { get; set; }

		/// <summary>
		/// Columns to display in view
		/// </summary>
		[XmlArray(ElementName = "ViewFields")]
		[XmlArrayItem(ElementName = "FieldRef", Namespace = "")]
		public List<SiteListViewInnerFieldRef> ViewFields { get; set; } = new List<SiteListViewInnerFieldRef>();
	}

	[Serializable]
	public class SiteListViewInnerFieldRef
	{
		[XmlAttribute(AttributeName = "Name")]
		public string Name { get; set; }
	}

	[Serializable]
	[XmlType(TypeName = "RowLimit", Namespace = "")]
	public class SiteListViewInnerRowLimit
	{
		[XmlAttribute(AttributeName = "Paged")]
		public bool Paged { get; set; }

		/// <summary>
		///     Number of rows to display on each page when view paging is enabled.
		/// </summary>
		[XmlText]
		public string Value { get; set; }

		public UInt32 GetValue()
		{
			// Must be a non-negative integer. A blank, negative or non-numeric value throws
			// ProvisioningException.
			if (UInt32.TryParse(Value, out UInt32 limitOut))
			{
				return limitOut;
			}
			else
			{
				throw new ProvisioningException("RowLimit.Value of '" + Value + "' in PnP is invalid");
			}
		}
	}

	/// <summary>
	/// CAML XML for grouping
	/// </summary>
	[Serializable]
	[XmlType(TypeName = "Aggregations", Namespace = "")]
	public class SiteListViewInnerAggregations
	{
		[XmlAttribute(AttributeName = "Value")]
		public string Value { get; set; }
	}
}
