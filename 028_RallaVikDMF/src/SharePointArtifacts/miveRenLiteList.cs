/*
 * Builds a lighter list record from explicit values or from an element's lowercase attributes,
 * adding a view dictionary serialized as "_Views". Create fixes BaseTemplate at 101 and Children
 * at 1, then reads flags and the permission mask from the element.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Runtime.Serialization;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.SharePointArtifacts
{
	[DataContract]
	public class miveRenLiteList : miveRenList
	{
		[DataMember(EmitDefaultValue = false, Name = "_Views")]
		public Dictionary<string, string> Views { get; set; }

		public miveRenLiteList()
			: base()
		{
		}//End Constructor

		public miveRenLiteList(Guid webId, Guid siteId, string webUrl, string title, Guid id, string description, Uri fullPath, int baseTemplate, SPBasePermissions effectiveBasePermissions)
			: base()
		{ 
			var rootSource = fullPath.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped);
			FullPathString = rootSource.TrimEnd('/') + "/" + fullPath.LocalPath.TrimStart('/').TrimEnd('/');
			
			WebUrl = webUrl;
			WebID = webId;
			SiteID = siteId;
			DisplayText = title;
			Description = description;
			ID = id;
			HasMetadataNavigation = false;
			HideFoldersNode = false;
			HasDocumentSetContentType = false;
			BaseTemplate = baseTemplate;
			IsPictureLibrary = baseTemplate == 109;
			EffectiveBasePermissions = effectiveBasePermissions;
		}//End Constructor

		public static miveRenLiteList Create(XmlElement listXml,Uri fullPath,string webUrl,RallaVik.DMF.Extensibility.IServer server)
		{
			ulong perms;
			// webid, siteid and id must hold GUID text: a missing one reads as empty and new Guid
			// throws FormatException. A missing defaultview becomes an empty title.
			return new miveRenLiteList(new Guid(listXml.GetAttribute("webid")),new Guid(listXml.GetAttribute("siteid")),webUrl,listXml.GetAttribute("name"),new Guid(listXml.GetAttribute("id")),listXml.GetAttribute("description"),fullPath,101,SPBasePermissions.EmptyMask)
			         {
			         	// Each boolean flag is false when its attribute is absent; a present value
			         	// goes through Convert.ToBoolean, which throws on non-boolean text. A
			         	// missing or unparsable permission mask becomes 0.
			         	Children = 1,
						EnableFolderCreation = listXml.HasAttribute("enablefoldercreation") && Convert.ToBoolean(listXml.GetAttribute("enablefoldercreation")),
						EnableMinorVersion = listXml.HasAttribute("enableminorversions") && Convert.ToBoolean(listXml.GetAttribute("enableminorversions")),
						EnableModeration = listXml.HasAttribute("enablemoderation") && Convert.ToBoolean(listXml.GetAttribute("enablemoderation")),
						EnableVersioning = listXml.HasAttribute("enableversioning") && Convert.ToBoolean(listXml.GetAttribute("enableversioning")),
						DefaultViewTitle = listXml.GetAttribute("defaultview"),
						EffectiveBasePermissionsRaw = ulong.TryParse(listXml.GetAttribute("effectivepermissions"), out perms) ? perms : 0
			         };
		}
	}//End Class
}//End Namespace
