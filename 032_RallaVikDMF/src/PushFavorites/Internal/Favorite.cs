/*
 * XML-serializable favorite record whose properties are written as attributes. The constructor
 * fills strings with empty text and Guids with Guid.Empty, so those properties start as empty
 * values rather than null. Key gives an identity built from the favorite's kind and its
 * case-folded name.
 */
using System;
using System.Xml.Serialization;
using RallaVik.DMF.Extensibility.PushFavorites;

namespace RallaVik.DMF.PushFavorites.Internal
{
    /// <summary>
    /// Support class containing list to be pushed data
    /// </summary>
    [Serializable, XmlRoot("Favorite")]
    public class Favorite : IFavorite
    {
        [XmlAttribute]
        public string Name { get; set; }

        [XmlAttribute]
        public string Type { get; set; }

        [XmlAttribute]
        public string Pushed { get; set; }

        [XmlAttribute]
        public string ServerURL { get; set; }

        [XmlAttribute]
        public string SiteURL { get; set; }

        [XmlAttribute]
        public string WebTitle { get; set; }

        [XmlAttribute]
        public string LibraryURL { get; set; }

        [XmlAttribute]
        public string ListTitle { get; set; }

        [XmlAttribute]
        public string Description { get; set; }

        [XmlAttribute]
        public Guid SiteID { get; set; }

        [XmlAttribute]
        public Guid WebID { get; set; }

        [XmlAttribute]
        public Guid ListID { get; set; }

        [XmlAttribute]
        public Guid FolderID { get; set; }

        [XmlAttribute]
        public string Folder { get; set; }

        [XmlAttribute]
        public string DefaultView { get; set; }

        [XmlAttribute]
        public string ItemId { get; set; }

        /// <summary>
        /// Example: Type "DocLib" and Name "Reports" give "Library|reports". A null Name gives
        /// "Site|" or another kind followed by an empty name, instead of throwing.
        /// </summary>
        public string Key => $"{GetFavoriteType()}|{Name?.ToLowerInvariant()}";


        public Favorite()
        {
            Name = "";
            Type = "";
            Pushed = "";
            ServerURL = "";
            SiteURL = "";
            WebTitle = "";
            LibraryURL = "";
            ListTitle = "";
            SiteID = Guid.Empty;
            WebID = Guid.Empty;
            ListID = Guid.Empty;
            FolderID = Guid.Empty;
            Folder = "";
            DefaultView = "";
            Description = string.Empty;
        }
        private FavoriteType GetFavoriteType()
        {
            // The comparison ignores case. Null or unrecognised Type text falls to the default and
            // counts as Site.
            switch (Type?.ToLowerInvariant())
            {
                case "site":
                    return FavoriteType.Site;
                case "doclib":
                    return FavoriteType.Library;
                case "folder":
                    return FavoriteType.Folder;
                case "docset":
                    return FavoriteType.DocumentSet;
                default:
                    return FavoriteType.Site;
            }
        }
    }
}
