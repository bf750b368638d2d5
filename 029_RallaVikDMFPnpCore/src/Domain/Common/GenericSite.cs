/*
 * Holds the settings for creating a site: base template, description, language, title and URL
 * segment. The template and language can be replaced later. Description reads as empty rather than
 * blank, Language is parsed on each read, and Url stays null until Set_Url runs.
 */
#region "Usings"
using RallaVik.DMF.PnpCore.Domain.SP;
#endregion

namespace RallaVik.DMF.PnpCore.Domain.Common
{
	public class GenericSite
	{
		#region "Variables & properties"
		private readonly string _description;
		private string _language;

		public bool MissingBaseSiteTemplate()
		{
			return (string.IsNullOrWhiteSpace(this.BaseSiteTemplate));
		}
		public string BaseSiteTemplate { get; private set; }

		public string Description
		{
			get
			{
				if (!string.IsNullOrWhiteSpace(_description))
				{
					return this._description;
				}

				return string.Empty;
			}
		}

		public bool MissingLanguage()
		{
			return (string.IsNullOrWhiteSpace(this._language));
		}
		public int Language
		{
			get
			{
				// Parses the stored string: "12" gives 12, while a blank or non-numeric value
				// gives -1.
				if (int.TryParse(this._language, out int language))
				{
					return language;
				}

				return -1;
			}
		}

		public string Title { get; private set; }

		public string UrlSegment { get; private set; }

		public string Url { get; private set; }

		#endregion

		#region "Constructors"
		public GenericSite(string baseSiteTemplate, string description, string language, string title, string urlSegment)
		{
			this.BaseSiteTemplate = baseSiteTemplate;

			this._description = description;
			this._language    = language;

			this.Title        = title;

			this.UrlSegment   = urlSegment;
		}
		#endregion

		#region "Set_XXXX() methods"
		public void Set_BaseSiteTemplate(string baseSiteTemplate)
		{
			this.BaseSiteTemplate = baseSiteTemplate;
		}

		/// <summary>
		/// Stored as text so that Language parses it back; a value above int.MaxValue fails that
		/// parse and reads as -1.
		/// </summary>
		public void Set_Language(uint languageId)
		{
			this._language = languageId.ToString();
		}

		public void Set_Url(SpItem spItem)
		{
			// Trailing slashes of the site URL are trimmed, so a URL ending in "/" and the segment
			// "news" are joined by one slash, not two.
			this.Url = spItem.GetSiteUrl().TrimEnd('/') + "/" +
					   this.UrlSegment;
		}
		#endregion

		/// <summary>
		/// Prints the raw language text rather than the parsed number, so a non-numeric value
		/// appears exactly as stored.
		/// </summary>
		public string GenericSite_ToString()
		{
			return "genericSite=Url:'" + this.Url +
				   "';Title:'" + this.Title +
				   "';UrlSegment:'" + this.UrlSegment +
				   "';Description:'" + this.Description +
				   "';BaseSiteTemplate:'" + this.BaseSiteTemplate +
				   "';Language:" + this._language + ";";
		}
	}
}
