using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// What the file list shows: the base of every filter (list, recent, recycle bin, shared, search). Filters are
    /// [Serializable] like SearchFilter: they travel to the local service and are saved with favourites and searches.
    /// </summary>
    [Serializable]
    public class ItemFilter
    {
        public string WebAppUrl { get; set; }
        public int PageSize { get; set; }

        /// <summary>
        /// Ties the service's log lines and callbacks to one request; see NewCorrelationId.
        /// </summary>
        public string CorrelationId { get; set; }

        /// <summary>
        /// "{process id}|{new guid}", e.g. "4312|0f8fad5b-d9cb-469f-a165-70867728950e".
        /// </summary>
        public static string NewCorrelationId() => $"{Process.GetCurrentProcess().Id}|{Guid.NewGuid()}";

        /// <summary>
        /// A copy whose lists can be changed without touching this filter. Filters hold no item collection of their
        /// own, so the lists they carry are always copied whatever copyItemsCollection says.
        /// </summary>
        public virtual ItemFilter Clone(bool copyItemsCollection = false) => (ItemFilter)MemberwiseClone();
    }

    /// <summary>
    /// A location that shows nothing (no navigation, or a location that is gone: then ErrorMessage says why).
    /// </summary>
    [Serializable]
    public class NullFilter : ItemFilter
    {
        public string ErrorMessage { get; set; }
    }

    /// <summary>
    /// A library, folder, choice, term or content-type node of the tree: the view, its paging, sorting and the
    /// narrowing filters (column, key, file type, content type, navigation term, in-place search) the service turns
    /// into the CAML / RenderListData query.
    /// </summary>
    [Serializable]
    public class SPListFilter : ItemFilter
    {
        public SPListFilter()
        {
        }

        /// <summary>
        /// For a tree node (list, folder, ...): its path is the location.
        /// </summary>
        public SPListFilter(TreeItemVM treeModel)
        {
            TreeModel = treeModel;
            Location = new Uri(treeModel.Path);
            WebAppUrl = treeModel.WebAppUrl;
            WebUrl = treeModel.WebUrl;
            ListId = treeModel is ListVM ? treeModel.ID : Guid.Empty;
            ListUrl = treeModel is ListVM ? treeModel.Path : null;
            CorrelationId = NewCorrelationId();
        }

        /// <summary>
        /// For a folder known only by its URL and its site.
        /// </summary>
        public SPListFilter(string location, string webAppUrl, string webUrl)
        {
            Location = new Uri(location);
            WebAppUrl = webAppUrl;
            WebUrl = webUrl;
            CorrelationId = NewCorrelationId();
        }

        public TreeItemVM TreeModel { get; set; }
        public Uri Location { get; set; }
        public string LocationUriString => Location?.OriginalString;
        public Guid ListId { get; set; }
        public string ListUrl { get; set; }
        public string WebUrl { get; set; }
        public string ViewName { get; set; }
        public string OrderBy { get; set; }
        public bool SortAscending { get; set; } = true;
        public string PageInfo { get; set; }

        /// <summary>
        /// True: all items without folders; false: folders as they are; null: as the view says.
        /// </summary>
        public bool? IsFlatView { get; set; }

        public ItemTermFilter NavigationTerm { get; set; }
        public List<ColumnFilter> ColumnFilters { get; set; } = new List<ColumnFilter>();
        public List<KeyFilterControlDefinition> KeyFilters { get; set; } = new List<KeyFilterControlDefinition>();
        public List<string> FileTypes { get; set; } = new List<string>();
        public string ContentTypeName { get; set; }
        public string InplaceSearchText { get; set; }

        /// <summary>
        /// Columns to show instead of the view's fields (empty: the view's).
        /// </summary>
        public List<string> Columns { get; set; } = new List<string>();

        /// <summary>
        /// Filter the loaded items on the client only; the service does not query again.
        /// </summary>
        public bool IsClientSideOnly { get; set; }

        /// <summary>
        /// Marks the favourite this filter was written for (Outlook folder sync).
        /// </summary>
        public Guid UpdateGuid { get; set; }

        /// <summary>
        /// Drops the column filter of the field (matched by name, ignoring case); each column holds at most one.
        /// </summary>
        public void RemoveColumnFilter(string fieldName) =>
            ColumnFilters.RemoveAll(f => string.Equals(f.FieldName, fieldName, StringComparison.OrdinalIgnoreCase));

        public override ItemFilter Clone(bool copyItemsCollection = false)
        {
            var clone = (SPListFilter)base.Clone(copyItemsCollection);
            clone.ColumnFilters = ColumnFilters?.Select(f => new ColumnFilter(f.FieldName, f.Conditions.Select(c => new ColumnFilterCondition(c.Value, c.MatchType)).ToList())).ToList();
            clone.KeyFilters = KeyFilters?.ToList();
            clone.FileTypes = FileTypes?.ToList();
            clone.Columns = Columns?.ToList();
            return clone;
        }
    }

    /// <summary>
    /// A library shown through its metadata navigation (a navigation term or key filters).
    /// </summary>
    [Serializable]
    public class MetadataNavigationFilter : SPListFilter
    {
    }

    /// <summary>
    /// The term of a managed-metadata column that narrows a list (metadata navigation).
    /// </summary>
    [Serializable]
    public class ItemTermFilter
    {
        public TermVM Term { get; set; }
        public string FieldName { get; set; }
        public bool IncludeDescendents { get; set; }
    }

    /// <summary>
    /// The filter of one column: one or more conditions (value and optional match type). Also the source of the
    /// list's FilterChanged / FilterCleared events.
    /// </summary>
    [Serializable]
    public class ColumnFilter
    {
        public string FieldName { get; set; }
        public List<ColumnFilterCondition> Conditions { get; set; } = new List<ColumnFilterCondition>();

        public ColumnFilter()
        {
        }

        public ColumnFilter(string fieldName, string value) : this(fieldName, new List<ColumnFilterCondition> { new ColumnFilterCondition(value) })
        {
        }

        public ColumnFilter(string fieldName, List<ColumnFilterCondition> conditions)
        {
            FieldName = fieldName;
            Conditions = conditions ?? new List<ColumnFilterCondition>();
        }

        /// <summary>
        /// The value of a plain (single value, no match type) filter: the first condition's.
        /// </summary>
        public string Value => Conditions.FirstOrDefault()?.Value ?? string.Empty;
    }

    /// <summary>
    /// A preset value of a column filter (from the column's values); an empty Value stands for "(empty)".
    /// </summary>
    public class ColumnFilterChoice
    {
        public string Value { get; set; }
        public string DisplayValue { get; set; }
    }

    /// <summary>
    /// The recent files.
    /// </summary>
    [Serializable]
    public class RecentFilesItemFilter : ItemFilter
    {
        public string OrderBy { get; set; }
        public bool SortAscending { get; set; }
    }

    /// <summary>
    /// The files shared with the user.
    /// </summary>
    [Serializable]
    public class SharedItemFilter : ItemFilter
    {
        public string OrderBy { get; set; }
        public bool SortAscending { get; set; }
    }

    /// <summary>
    /// The recycle bin of a site (or DMF's own recycled Outlook items and mail rules).
    /// </summary>
    [Serializable]
    public class RecycledItemFilter : ItemFilter
    {
        public Uri Location { get; set; }
        public Guid SiteId { get; set; }
        public string ViewName { get; set; }
        public string OrderBy { get; set; }
        public bool SortAscending { get; set; }
        public string PageInfo { get; set; }
        public RecycleBin.RecycledItemTypes itemtype { get; set; }
    }

    /// <summary>
    /// Narrows the choices of a cascading lookup to those whose CascadeFilterField is the parent's chosen id;
    /// SelectedIds are kept even if they do not match.
    /// </summary>
    public class LookupChoiceFilter
    {
        public string ParentId { get; }
        public string CascadeFilterField { get; }
        public List<string> SelectedIds { get; } = new List<string>();

        public LookupChoiceFilter()
        {
        }

        public LookupChoiceFilter(string parentId, string cascadeFilterField)
        {
            ParentId = parentId;
            CascadeFilterField = cascadeFilterField;
        }
    }
}

namespace RallaVik.DMF.WPFExtensions.RecycleBin
{
    /// <summary>
    /// Which recycle bin a RecycledItemFilter reads.
    /// </summary>
    public enum RecycledItemTypes
    {
        SharePointSectionItemType,
        OutlookItemType,
        MailRuleItemType
    }
}
