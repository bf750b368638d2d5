/*
 * Holds a list's description, template type, title and URL segment, all set once in the
 * constructor. Description reads as an empty string when it was given as null or whitespace.
 */
namespace RallaVik.DMF.PnpCore.Domain.Common
{
	public class GenericSiteList
	{
		private readonly string _description;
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

		public string TemplateType { get; private set; }

		public string Title { get; private set; }

		public string UrlSegment { get; private set; }

		public GenericSiteList(string description, string templateType, string title, string urlSegment)
		{
			this._description = description;

			this.TemplateType = templateType;

			this.Title        = title;
			this.UrlSegment   = urlSegment;
		}
	}
}
