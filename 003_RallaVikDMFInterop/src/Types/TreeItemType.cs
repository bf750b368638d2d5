/*
 * Kinds of tree node as bit flags, so a filter can name several kinds at once.
 */
using System;
using System.Linq.Expressions;

namespace RallaVik.DMF.Interop.Types
{
    [Flags]
    public enum TreeItemType
    {
        None            = 0,
        WebApplication  = 1,
        SiteCollection  = 2,
        Site            = 4,
        Library         = 8,
        Folder          = 0x10,
        DocumentSet     = 0x20,
        /// <summary>
        /// All is 0x3F and leaves out None, which is 0.
        /// </summary>
        All             = WebApplication | SiteCollection | Site | Library | Folder | DocumentSet
    }
}
