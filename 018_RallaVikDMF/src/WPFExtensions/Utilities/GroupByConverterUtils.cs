using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>Finds the GroupByItem (paging data of a group) behind a group header.</summary>
    public static class GroupByConverterUtils
    {
        public static bool TryMatchGroupByItem(IEnumerable<GroupByItem> groupByItems, GroupByHeaderInfo header, out GroupByItem groupByItem)
        {
            groupByItem = groupByItems?.FirstOrDefault(g => g.IsSingleLevel && SameName(g.Name, header?.Name));
            return groupByItem != null;
        }

        public static bool TryMatchGroupByItem(IEnumerable<GroupByItem> groupByItems, GroupByHeaderInfo header,
            GroupByHeaderInfo parentHeader, out GroupByItem groupByItem)
        {
            groupByItem = groupByItems?.FirstOrDefault(g => !g.IsSingleLevel
                                                            && SameName(g.Name, header?.Name)
                                                            && SameName(g.Parent, parentHeader?.Name));
            return groupByItem != null;
        }

        private static bool SameName(string a, string b) =>
            string.Equals(a ?? string.Empty, b ?? string.Empty, StringComparison.OrdinalIgnoreCase);
    }
}
