/*
 * Bit-flag kinds of file list entry, so one value can hold several kinds.
 */
using System;

namespace RallaVik.DMF.Interop.Types
{
    [Flags]
    public enum ListItemType
    {
        Default     = 0x1,
        Lite        = 0x2,
        Recent      = 0x4,
        Search      = 0x8,
        LiteFolder  = 0x10,
        Folder      = 0x20,
        Recycle     = 0x40,
        /// <summary>
        /// All is 0x7F, which sets every bit above. No member is zero, so a value of 0 matches none
        /// of them.
        /// </summary>
        All         = Default | Lite | Recent | Search | LiteFolder | Folder | Recycle
    };
}
