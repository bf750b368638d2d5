using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Runtime.Serialization;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.WPFExtensions;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.Types.DocumentGeneration;

namespace RallaVik.DMF.Types
{
    /// <summary>
    /// One column value of an item (or, in FieldNameMappings, one column of the view with an empty value).
    /// </summary>
    [DataContract]
    public class FileItemField
    {
        [DataMember] public string InternalName { get; set; }
        [DataMember] public string Name { get; set; }
        [DataMember] public string Value { get; set; }
        [DataMember] public string Type { get; set; }
        [DataMember] public string MappedName { get; set; }
        [DataMember] public Guid ID { get; set; }
        [DataMember] public bool ReadOnly { get; set; }
        [DataMember] public string DisplayFormat { get; set; }
        [DataMember] public string SourceType { get; set; }
        [DataMember] public int LCID { get; set; }
        [DataMember] public string SchemaXml { get; set; }
        [DataMember] public bool Hidden { get; set; }
        [DataMember] public bool IsSharePointInternalField { get; set; }
        [DataMember] public bool Indexed { get; set; }

        public FileItemField(string internalName, string name, string value, string type)
        {
            InternalName = internalName;
            Name = name;
            Value = value;
            Type = type;
            SourceType = type;
            MappedName = internalName;
        }

        public FileItemField(string internalName, string name, string value, string type, string mappedName, Guid id, bool readOnly,
            string displayFormat, string sourceType, int lcid, string schemaXml, bool hidden, bool isSharePointInternalField = false)
            : this(internalName, name, value, type)
        {
            MappedName = mappedName;
            ID = id;
            ReadOnly = readOnly;
            DisplayFormat = displayFormat;
            SourceType = sourceType;
            LCID = lcid;
            SchemaXml = schemaXml;
            Hidden = hidden;
            IsSharePointInternalField = isSharePointInternalField;
        }

        /// <summary>
        /// The value as shown in the list: lookups and people without their ids, dates in the site's culture.
        /// </summary>
        public string DisplayValue => FormatValue(Type, LCID, DisplayFormat, Value);

        public FileItemField Clone() => (FileItemField)MemberwiseClone();

        /// <summary>
        /// "1;#Anna;#2;#Ben" → "Anna; Ben"; an ISO date → the short date (and time unless the format is DateOnly) of
        /// the culture lcid (0: current culture); anything else unchanged.
        /// </summary>
        public static string FormatValue(string type, int lcid, string displayFormat, string value)
        {
            if (string.IsNullOrEmpty(value)) return value ?? string.Empty;

            if (value.Contains(";#"))
            {
                var parts = value.Split(new[] { ";#" }, StringSplitOptions.None);
                return string.Join("; ", parts.Where((p, i) => i % 2 == 1 && p.Length > 0));
            }

            if (string.Equals(type, "DateTime", StringComparison.OrdinalIgnoreCase)
                && DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out var date))
            {
                var culture = lcid > 0 ? new CultureInfo(lcid) : CultureInfo.CurrentCulture;
                var local = date.ToLocalTime();
                return string.Equals(displayFormat, "DateOnly", StringComparison.OrdinalIgnoreCase)
                    ? local.ToString(culture.DateTimeFormat.ShortDatePattern, culture)
                    : local.ToString(culture.DateTimeFormat.ShortDatePattern + " " + culture.DateTimeFormat.ShortTimePattern, culture);
            }

            return value;
        }
    }

    /// <summary>
    /// The items of one page of a list, library, search or recent view, with the columns and formats to show them.
    /// </summary>
    [DataContract]
    public class DMFItemsCollection : IDMFItemsCollection
    {
        private ObservableCollection<FileListItem> _itemsCollection;

        public event NotifyCollectionChangedEventHandler CollectionChanged;
        public event PropertyChangedEventHandler PropertyChanged;

        public DMFItemsCollection()
        {
            ItemsCollection = new ObservableCollection<FileListItem>();
        }

        [DataMember] public string CultureID { get; set; }
        [DataMember] public string DateOnlyFormat { get; set; }
        [DataMember] public string DateTimeFormat { get; set; }
        [DataMember] public ImvSpList List { get; set; }
        [DataMember] public string ListSchema { get; set; }
        [DataMember] public string ViewName { get; set; }
        [DataMember] public string ChangeToken { get; set; }
        [DataMember] public string CorrelationId { get; set; }
        [DataMember] public ObservableDictionary<string, FileItemField> FieldNameMappings { get; set; } = new ObservableDictionary<string, FileItemField>();
        [DataMember] public List<string> FileTypes { get; set; } = new List<string>();
        [DataMember] public GroupBy GroupBy { get; set; } = new GroupBy();
        [DataMember] public string nextPageInfo { get; set; }
        [DataMember] public bool HasException { get; set; }
        [DataMember] public LoadMessages LoadMessages { get; set; }
        [DataMember] public bool IsFlatView { get; set; }

        /// <summary>
        /// Selection of the UI; not sent over the wire.
        /// </summary>
        public List<FileListItem> SelectedUIItems { get; set; } = new List<FileListItem>();

        [DataMember]
        public ObservableCollection<FileListItem> ItemsCollection
        {
            get => _itemsCollection;
            set
            {
                if (_itemsCollection != null) _itemsCollection.CollectionChanged -= OnItemsCollectionChanged;
                _itemsCollection = value;
                if (_itemsCollection != null) _itemsCollection.CollectionChanged += OnItemsCollectionChanged;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ItemsCollection)));
            }
        }

        ISPList IDMFFileListItemCollection.List => List;

        private void OnItemsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e) => CollectionChanged?.Invoke(this, e);
    }

    /// <summary>
    /// The items of a library read from a "lite" (REST / RenderListData) server, with the view data the list needs.
    /// </summary>
    [DataContract]
    public class DMFLiteItemsCollection : DMFItemsCollection
    {
        [DataMember] public Dictionary<string, string> Views { get; set; }
        [DataMember] public List<miveRenField> Fields { get; set; }
        [DataMember] public ViewScope CurrentViewScope { get; set; }
        [DataMember] public IEnumerable<ContentTypeTemplate> ContentTypeTemplates { get; set; }
    }

    /// <summary>
    /// The grouping of a view (one or two levels) and the paging of its groups.
    /// </summary>
    [DataContract]
    public class GroupBy
    {
        [DataMember] public string GroupByFieldName { get; set; }
        [DataMember] public string GroupByParentFieldName { get; set; }
        [DataMember] public bool GroupByExpanded { get; set; }
        [DataMember] public bool NeedsRefresh { get; set; }
        [DataMember] public List<GroupByItem> GroupByItems { get; set; } = new List<GroupByItem>();
        [DataMember] public bool GroupByPaged { get; set; }
        [DataMember] public int GroupByPageStartCount { get; set; } = -1;
        [DataMember] public int GroupByPageEndCount { get; set; } = -1;
        [DataMember] public int GroupByTotalCount { get; set; }
        [DataMember] public int GroupLimit { get; set; } = -1;
        [DataMember] public int RowLimit { get; set; } = -1;

        /// <summary>
        /// The group the list asks the service to load (set before RefreshFilesByGroupByName).
        /// </summary>
        [DataMember] public GroupByItem SelectedGroupByItem { get; set; }
        [DataMember] public string SelectedGroupByNameBefore { get; set; }

        public bool IsValid => !string.IsNullOrWhiteSpace(GroupByFieldName);
        public bool IsSingleLevel => string.IsNullOrWhiteSpace(GroupByParentFieldName);

        /// <summary>
        /// A grouped view shown collapsed: the items of a group are fetched when it is expanded.
        /// </summary>
        public static bool IsGroupByCollapsed(GroupBy groupBy) => groupBy != null && groupBy.IsValid && !groupBy.GroupByExpanded;
    }
}

namespace RallaVik.DMF.WPFExtensions
{
    using RallaVik.DMF.Types;

    /// <summary>
    /// One group of a grouped view: its value (Name), the value of its first-level group (Parent) and paging.
    /// </summary>
    [DataContract]
    public class GroupByItem
    {
        [DataMember] public string Name { get; set; }
        [DataMember] public string Parent { get; set; }
        [DataMember] public int Level { get; set; }
        [DataMember] public string ItemCount { get; set; }
        [DataMember] public miveRenField GroupByField { get; set; }
        [DataMember] public miveRenField ParentGroupByField { get; set; }
        [DataMember] public int WebLcid { get; set; }
        [DataMember] public string NextPageInfo { get; set; }

        public bool IsSingleLevel => string.IsNullOrWhiteSpace(ParentGroupByField?.InternalName);

        /// <summary>
        /// The item belongs to this group: its group column (and for two levels its parent column) shows the group's values.
        /// </summary>
        public bool Matches(FileListItem item)
        {
            bool FieldMatches(miveRenField field, string expected) =>
                item.Fields.TryGetValue(field.InternalName, out var value)
                && string.Equals(GetMatchValue(field, WebLcid, value.Value), expected ?? string.Empty, StringComparison.OrdinalIgnoreCase);

            return item != null && GroupByField != null && FieldMatches(GroupByField, Name)
                   && (IsSingleLevel || FieldMatches(ParentGroupByField, Parent));
        }

        /// <summary>
        /// The raw value of the group column as the group header shows it.
        /// </summary>
        public static string GetMatchValue(miveRenField field, int lcid, string value) =>
            FileItemField.FormatValue(field?.Type, lcid, field?.Format, value);
    }

    /// <summary>
    /// What a group header (expander) of the list stands for.
    /// </summary>
    public class GroupByHeaderInfo
    {
        public string Name { get; set; }
        public string ParentName { get; set; }

        /// <summary>
        /// The first-level header of a two-level grouping (its children are headers, not items).
        /// </summary>
        public bool IsParent { get; set; }

        public int NumberOfFieldLevels { get; set; }

        public override string ToString() => string.IsNullOrEmpty(ParentName) ? Name : $"{ParentName}/{Name}";
    }
}
