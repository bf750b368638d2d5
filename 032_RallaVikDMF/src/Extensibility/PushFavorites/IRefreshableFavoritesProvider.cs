namespace RallaVik.DMF.Extensibility.PushFavorites
{
	using System.Collections.Generic;
	using System.Runtime.InteropServices;

	/// <summary>
	/// forceRefresh=true asks that the underlying cache also be refreshed, while false may return
	/// cached groups.
	/// </summary>
	[ComVisible(true)]
	[Guid("289C3461-79FF-4FEE-B252-49CE89CBB35E")]
	public interface IRefreshableFavoritesProvider
	{

		/// <summary>
		/// Used to obtain an updated list of favorite groups.
		/// </summary>
		/// <param name="forceRefresh">
		/// If true will ensure cache was refreshed as well.
		/// </param>
		/// <returns>The favorite groups.</returns>
		IEnumerable<IGroup> GetFavorites(bool forceRefresh);
	}
}
