namespace RallaVik.DMF.Extensibility.PushFavorites
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// The identifying fields are Guids, while ItemId is a string and Type is a free string rather
	/// than FavoriteType, so values are not checked against the enum. Guid properties cannot be
	/// null, so an unset ID arrives as Guid.Empty. Member order defines the COM vtable, so new
	/// members belong at the end.
	/// </summary>
	[ComVisible(true)]
	[Guid("73EDC9F3-0DB1-4FB3-BF89-3AB4CE40ACD1")]
	public interface IFavorite
	{
		/// <summary>
		/// Gets or sets the default view of the list to which to navigate.
		/// </summary>
		string DefaultView { get; set; }

		/// <summary>
		/// Gets or sets the user-specified description for the favorite, optional.
		/// </summary>
		string Description { get; set; }

		/// <summary>
		/// Gets or sets the folder name, if any.
		/// </summary>
        string Folder { get; set; }

		/// <summary>
		/// Gets or sets the unique ID of the folder.
		/// </summary>
        Guid FolderID { get; set; }

		/// <summary>
		/// Gets or sets the URL to the list view.
		/// </summary>
        string LibraryURL { get; set; }

		/// <summary>
		/// Gets or sets the unique ID of the list.
		/// </summary>
        Guid ListID { get; set; }

		/// <summary>
		/// Gets or sets the name for the list.
		/// </summary>
        string ListTitle { get; set; }

		/// <summary>
		/// Gets or sets the user-specified name for the favorite.
		/// </summary>
        string Name { get; set; }

		/// <summary>
		/// Gets or sets the URL for the root of the server.
		/// </summary>
        string ServerURL { get; set; }

		/// <summary>
		/// Gets or sets the unique ID for the site collection.
		/// </summary>
        Guid SiteID { get; set; }

		/// <summary>
		/// Gets or sets the URL to the site into which the list and/or folder
		/// is located.
		/// </summary>
        string SiteURL { get; set; }

		/// <summary>
		/// Gets or sets the type of the favorite.
		/// </summary>
        string Type { get; set; }

		/// <summary>
		/// Gets or sets the unique ID of the web.
		/// </summary>
        Guid WebID { get; set; }

		/// <summary>
		/// Gets or sets the title of the web/page into which the list lives.
		/// </summary>
        string WebTitle { get; set; }

		/// <summary>
		/// Gets or sets the ID of the item, if any.
		/// </summary>
        string ItemId { get; set; }
	}
}
