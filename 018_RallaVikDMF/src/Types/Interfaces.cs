/*
 * Declares the delegates, enums and the IDMFItemsCollection interface shared by item-loading code.
 * IDMFItemsCollection describes a loaded set of list items together with its list, view, schema,
 * culture date formats, change token, next-page info, group-by and selection. It exposes
 * collection and property change events.
 */
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.SharePoint.Types;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;

namespace RallaVik.DMF.Types
{
    public delegate void DataLoaded(string message, object data);
    public delegate void CollectionChanged(ItemFilter filter);

    /// <summary>
    /// Takes the same parameters as the UpdatedItems callback operation, so a received callback can
    /// be handed to handlers of this delegate without reshaping its arguments.
    /// </summary>
    public delegate void UpdatedItems(IDMFItemsCollection updatedItems, string filterHash, List<string> changedIds, ItemFilter filter);
    public delegate void LocationHasChanges();
    public delegate void ParentCollectionChanged();


    public enum FileOperation { MoveNext, MovePrevious, None, RefreshOnly, RefreshWithoutCache, RefreshByGroupBy, RefreshByGroupByWithoutCache, GroupByMoveNext, GroupByMovePrevious};

    public enum AccessTypes { Opened, Saved, OpenedAndSaved, Unknown, Removed, RecentlyEdited, ViewAccess, DocumentLibrary, Available, favourite, recent, both };

    /// <summary>
    /// A flags enum: None is 0, so a value with no bits set means no messages. Any new member needs
    /// its own power of two so that values combine with | and test with HasFlag.
    /// </summary>
    [Flags]
    public enum LoadMessages { None = 0, ViewModifiedForLvt = 1 };

    public interface IDMFItemsCollection : Extensibility.IDMFFileListItemCollection
    {
        
        #region ========== Properties ==========
        string CultureID { get; set; }
        string DateOnlyFormat { get; set; }
        string DateTimeFormat { get; set; }
        ImvSpList List { get; set; }

        string ListSchema { get; set; }
        string ViewName { get; set; }
        string ChangeToken { get; set; }
        #endregion


        #region ========== Events ==========
        event NotifyCollectionChangedEventHandler CollectionChanged;
        #endregion


        #region ========== Other ==========
        string CorrelationId { get; set; }


        ObservableDictionary<string, FileItemField> FieldNameMappings { get; set; }
        List<string> FileTypes { get; set; }
        GroupBy GroupBy { get; set; }
        List<FileListItem> SelectedUIItems { get; set; }

        #region ========== Collections (Items) ==========
        ObservableCollection<FileListItem> ItemsCollection { get; set; }

        string nextPageInfo { get; set; }
        #endregion

        #endregion

        event PropertyChangedEventHandler PropertyChanged;
        bool HasException { get; set; }
        LoadMessages LoadMessages { get; set; }
    }
}
