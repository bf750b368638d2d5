namespace RallaVik.DMF.Extensibility.PushFavorites
{
	using System;
	using System.Collections.Generic;
	using System.Runtime.InteropServices;

	/// <summary>
	/// Groups can nest through Groups, so consumers walking the tree must recurse. Each group
	/// carries both full Favorites and LiteFavorites, and Id is read-only for callers.
	/// </summary>
	[ComVisible(true)]
	[Guid("F2DE2943-A073-4341-84A8-DED4A0353FDD")]
	public interface IGroup
	{
		/// <summary>
		/// Gets the child groups for this group.
		/// </summary>
		IEnumerable<IGroup> Groups { get; }

		/// <summary>
		/// Gets the favorites for this group.
		/// </summary>
		IEnumerable<IFavorite> Favorites { get; }

		/// <summary>
		/// Gets or sets the name.
		/// </summary>
		string Name { get; set; }

		/// <summary>
		/// Gets the lite favorites for this group.
		/// </summary>
		IEnumerable<ILiteFavorite> LiteFavorites { get; }

		/// <summary>
		/// Gets the unique ID for this group.
		/// </summary>
		Guid Id { get; }
	}
}
