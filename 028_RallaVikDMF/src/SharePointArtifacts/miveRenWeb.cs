/*
 * Describes a web inside a site, with change tokens and a lite flag, exposed to callers through
 * ISPWeb.
 */
using System;
using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.SharePointArtifacts
{
	public class miveRenWeb : miveRenArtifact, ISPWeb
	{
		public Guid SiteID { get; set; }
		public long Children { get; set; }
		public string ChangeToken { get; set; }
		public string SiteChangeToken { get; set; }
		public bool IsLite { get; set; }

		/// <summary>
		/// ISPWeb reads map onto the base artifact's ID, path and display text.
		/// </summary>
		Guid ISPWeb.Id { get { return ID; } }
		string ISPWeb.WebUrl { get { return FullPathString; } }
		string ISPWeb.Title { get { return DisplayText; } }
		Guid ISPWeb.SiteId { get { return SiteID; } }

		public miveRenWeb()
			: base()
		{
		}//End Constructor
	}//End Class
}//End Namespace
