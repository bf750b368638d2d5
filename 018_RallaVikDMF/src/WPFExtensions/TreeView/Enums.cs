/*
 * Flag enums for which host owns the active tree and which tree modes apply. The values are
 * distinct powers of two so they combine, and Browse, Favorites and Recent are aliases for
 * existing bits.
 */
using System;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    [Flags]
    public enum ActiveTreeOwner { None = 0, Outlook = 1, DMF = 2, Other = 4, TabView = 8 }     

    [Flags]
    public enum TreeMode { None = 0, SharePoint = 1, Favourites = 2, AddFavourite = 4, Recents = 8, Search = 16,
        Home = 32, FolderTree = 64, AppsAndDocs = 128, Queries = 256, SearchPanel = 512, FileSystem = 1024, EmailManagement = 2048,
        // the Outlook add-in's (024) names
        Browse = SharePoint, Favorites = Favourites, Recent = Recents }     
}
