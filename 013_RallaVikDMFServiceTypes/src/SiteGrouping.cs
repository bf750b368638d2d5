/*
 * Grouping options as bit flags; each is one bit, so they combine.
 */
using System;

namespace RallaVik.DMF.ServiceTypes
{
    [Flags]
    public enum SiteGrouping
    {
        None = 0,
        EnableGrouping = 1,
        FilterGroupsUsingSearch = 2,
        UseServerSideFiltering = 4,
    }
}
