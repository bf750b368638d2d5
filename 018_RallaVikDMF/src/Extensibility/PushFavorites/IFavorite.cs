/*
 * Declares a COM-visible favorite located by server, site, web, list and folder, each given by URL
 * or title and a Guid. It also carries a name, description, default view and item id.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.PushFavorites
{
    [ComVisible(true)]
    [Guid("73EDC9F3-0DB1-4FB3-BF89-3AB4CE40ACD1")]
    public interface IFavorite
    {
        string DefaultView { get; set; }
        string Description { get; set; }
        string Folder { get; set; }
        Guid FolderID { get; set; }
        string LibraryURL { get; set; }
        Guid ListID { get; set; }
        string ListTitle { get; set; }
        string Name { get; set; }
        Guid SiteID { get; set; }
        string SiteURL { get; set; }
        /// <summary>
        /// Type is a plain string here, while ILiteFavorite uses the FavoriteType enum.
        /// </summary>
        string Type { get; set; }
        Guid WebID { get; set; }
        string WebTitle { get; set; }
        string ItemId { get; set; }

        /// <summary>
        /// Gets or sets the server URL.
        /// </summary>
        string ServerURL { get; set; }
    }
}
