namespace RallaVik.DMF.Extensibility.PushFavorites
{
	using System.Runtime.InteropServices;

	/// <summary>
	/// Exposed to COM, so the implicit values 0 to 3 are part of the contract. Inserting or
	/// reordering members changes what existing callers receive.
	/// </summary>
	[ComVisible(true)]
	[Guid("D55A4150-521E-4C20-BA8C-F050B31B8598")]
	public enum FavoriteType
	{
		/// <summary>
		/// Specifies a site.
		/// </summary>
		Site,

		/// <summary>
		/// Specifies a list/library.
		/// </summary>
		Library,

		/// <summary>
		/// Specifies a folder.
		/// </summary>
		Folder,

		/// <summary>
		/// Specifies a document set.
		/// </summary>
		DocumentSet
	}
}
