/*
 * Holds the settings for creating a site collection, all set once through the constructor, and
 * offers checks for the optional template, administrators and hub site URL. Url stays null until
 * SetUrl builds it under the web application's "/sites/" path.
 */
using RallaVik.DMF.PnpCore.Domain.SP;
using System.Collections.Generic;

namespace RallaVik.DMF.PnpCore.Domain.Common
{
	public class GenericSiteCollection
	{
		public string Title { get; private set; }

		public bool HasTemplate()
		{
			return (!string.IsNullOrWhiteSpace(this.TemplateNameAndConfigurationID));
		}
		public string TemplateNameAndConfigurationID { get; private set; }

		public SpUser Owner { get; private set; }

		public bool HasAdministrator()
		{
			// With a null list, the null-conditional comparison is false, so this reports no
			// administrator instead of throwing.
			return (this.Administrators?.Count > 0);
		}
		public List<SpUser> Administrators { get; private set; }

		public string UrlSegment { get; private set; }

		public bool HasHubSiteUrl()
		{
			return (!string.IsNullOrWhiteSpace(this.HubSiteUrl));
		}
		public string HubSiteUrl { get; private set; }

		public int TimeZoneId { get; private set; }

		public uint Language { get; private set; }

		public long StorageInMegabytes { get; private set; }

		public string Url { get; private set; }

		public GenericSiteCollection(string title, string templateNameAndConfigurationID, SpUser owner, List<SpUser> administrators, string urlSegment, string hubSiteUrl, int timeZoneId, uint language, long storageInGigabytes)
		{
			this.Title = title;
			this.TemplateNameAndConfigurationID = templateNameAndConfigurationID;
			this.Owner = owner;
			this.Administrators = administrators;
			this.UrlSegment = urlSegment;
			this.HubSiteUrl = hubSiteUrl;
			this.TimeZoneId = timeZoneId;
			this.Language = language;

			// The argument is in gigabytes and is stored in megabytes: 5 becomes 5120.
			this.StorageInMegabytes = storageInGigabytes * 1024;
		}

		public void SetUrl(SpItem spItem)
		{
			// Trailing slashes on the web application URL are trimmed first, so exactly one slash
			// precedes "sites".
			this.Url = spItem.WebApplicationUrl.TrimEnd('/') + "/sites/" + this.UrlSegment;
		}
	}
}
