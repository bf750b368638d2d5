/*
 * Holds one page of rendered list data: the rows as ListItem objects plus paging markers. Row,
 * NextHref and PrevHref start as an empty list and empty strings, so an instance that never
 * receives them reads as a page with no rows and no neighbouring pages.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes.Rest.Rldas {

    public class ListData {
        public string CurrentFolderSpItemUrl { get; set; }

        public string FilterLink { get; set; }

        public int FirstRow { get; set; }

        public string FolderPermissions { get; set; }
        public string ForceNoHierarchy { get; set; }
        public string HierarchyHasIndention { get; set; }

        public int LastRow { get; set; }

        public string NextHref { get; set; } = string.Empty;

        public string PrevHref { get; set; } = string.Empty;

        public bool RootFolderNotExist { get; set; }

        public int RowLimit { get; set; }

        public List<ListItem> Row { get; set; } = new List<ListItem>();
    }
}
