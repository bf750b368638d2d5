using System;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    [Flags]
    public enum ActiveTreeOwner { None = 0, Outlook = 1, DMF = 2, Other = 4 }     

    /// <summary>
    /// The values are powers of two so that modes combine; for example, SharePoint | Favourites is
    /// 3.
    /// </summary>
    [Flags]
    public enum TreeMode { None = 0, SharePoint = 1, Favourites = 2, AddFavourite = 4, Recents = 8, Search = 16 }     
}
