namespace RallaVik.DMF.Extensibility.PushFavorites
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// A reduced favorite with only a name, a path and a FavoriteType. Id has no setter, so it is
	/// fixed by the implementation.
	/// </summary>
	[ComVisible(true)]
	[Guid("F35922A4-6F54-435D-9B90-0DB361AABAAE")]
	public interface ILiteFavorite
	{
		/// <summary>
		/// Gets or sets the name of the favorite as defined by the favorite
		/// service.
		/// </summary>
		string Name { get; set; }

		/// <summary>
		/// Gets or sets the URL of the favorite site, library, or folder.
		/// </summary>
		string Path { get; set; }

		/// <summary>
		/// Gets or sets type of the favorite.
		/// </summary>
		FavoriteType Type { get; set; }

		/// <summary>
		/// Gets the unique ID for this favorite.
		/// </summary>
		Guid Id { get; }
	}
}
