/*
 * Tree modes as bit flags. Unknown is 0, and there is no combined member.
 */
using System;

namespace RallaVik.DMF.Interop.Types
{
    [Flags]
    public enum TreeMode
    {
        Unknown = 0,
        SharePoint = 1,
        Favourites = 2,
        AddFavourite = 4,
        Recents = 8,
        Search = 16
    }
}
