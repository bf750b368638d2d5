/*
 * Describes a site collection with its root web, child count, template, hub ID and lite flag; both
 * constructors normalize the URL to authority plus unescaped path, without query.
 */
using System;
using System.ComponentModel;

namespace RallaVik.DMF.SharePointArtifacts
{
	public class miveRenSite : miveRenArtifact
	{
		public long Children { get; set; }
		public Guid RootWebID { get; set; }
		public bool IsMySite { get; set; }
		public string WebTemplate { get; set;}
		public System.Guid HubSiteId { get; set; }
		/// <summary>
		/// DefaultValue is only metadata; IsLite still starts false because that is the bool
		/// default.
		/// </summary>
		[DefaultValue(false)]
		public bool IsLite { get; set; }
		public miveRenWeb RootWeb { get; set; }
		public string ChangeToken { get; set; }

		public miveRenSite() : base() { }
		public miveRenSite(Uri fullPath, string title, long children, SPBasePermissions perms, miveRenWeb rootWeb, string webTemplate, bool isLite, bool isMySite = false)
			: this()
		{
			FullPathString = fullPath.GetLeftPart(UriPartial.Authority).TrimEnd('/') + fullPath.LocalPath;
			DisplayText = title;
			Children = children;
			EffectiveBasePermissions = perms;
			IsMySite = isMySite;
			RootWeb = rootWeb;
			IsLite = isLite;
			WebTemplate = webTemplate;
		}

		public miveRenSite(string url, string title)
			: this()
		{
			// The URL must be absolute or the Uri constructor throws; this lite form grants
			// FullMask and leaves RootWeb null.
			Uri fullPath = new Uri(url);
			FullPathString = fullPath.GetLeftPart(UriPartial.Authority).TrimEnd('/') + fullPath.LocalPath;
			DisplayText = title;
			Children = 1;
			EffectiveBasePermissions = SPBasePermissions.FullMask;
			IsLite = true;
		}
	}//End Class
}//End Namespace
