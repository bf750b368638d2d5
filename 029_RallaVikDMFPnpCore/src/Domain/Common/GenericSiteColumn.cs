/*
 * Immutable pair of a column's internal name and title, set once in the constructor.
 */
namespace RallaVik.DMF.PnpCore.Domain.Common
{
	public class GenericSiteColumn
	{
		public string InternalName { get; private set; }

		public string Title { get; private set; }

		public GenericSiteColumn(string internalName, string title)
		{
			this.InternalName = internalName;
			this.Title        = title;
		}
	}
}
