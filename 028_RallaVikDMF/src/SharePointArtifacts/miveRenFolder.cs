/*
 * Holds a folder on top of the shared artifact data: its owning site, web and list, child count,
 * document-set flags, default view, change token, site URL, item ID and content type.
 */
using System;
using RallaVik.DMF.Extensibility;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.SharePointArtifacts
{
	public class miveRenFolder : miveRenArtifact
	{
		public Guid SiteID { get; set; }
		public Guid WebID { get; set; }
		public Guid ListID { get; set; }
		public string ListName { get; set; }
		public long Children { get; set; }
		public bool ISDocSet { get; set; }
		public bool HasDocumentSetContentType { get; set; }
		public string DefaultView { get; set; }
		public string ChangeToken { get; set; }
		public string SiteUrl { get; set; }
		public string ItemId { get; set; }
		public string ContentTypeId { get; set; }
		public string ContentTypeName { get; set; }

		public miveRenFolder()
			: base()
		{
		}//End Constructor
	}//End Class
}//End Namespace
