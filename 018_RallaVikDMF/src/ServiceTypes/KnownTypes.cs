/*
 * Supplies the concrete types the serializer must know for the service contracts: the shared base
 * list, followed by this assembly's view-model, filter, search-definition and item-collection
 * types. The list is built once when the class initialises. GetKnownTypes returns it for any
 * provider, which fits the static-method form that ServiceKnownTypeAttribute accepts.
 */
using DMFUtilities;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.DMF.WPFExtensions.TreeView;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace RallaVik.DMF.ServiceTypes
{
    public static class KnownTypes
    {
        /// <summary>
        /// Concat followed by ToList builds the combined sequence once at type initialisation, so
        /// later calls never run the Concat again. BaseKnownTypes.Types comes first, then these
        /// entries in source order. Where a contract declares a base class or an interface, such as
        /// IDMFItemsCollection in the items-updated callbacks, the DataContractSerializer can only
        /// handle a concrete instance whose type is listed here; any other type makes serialization
        /// fail.
        /// </summary>
        private static readonly IEnumerable<Type> s_knownTypes = BaseKnownTypes.Types.Concat(new List<Type>()
        {
            typeof(TreeItemBase),
            typeof(ListVM),
            typeof(RecycleBinVM),
            typeof(ServerCollection),
            typeof(FolderVM),
            typeof(SharedGroupVM),
            typeof(SharedFilesVM),
            typeof(SharedListItem),
            typeof(DocumentSetVM),
            typeof(FolderGroupVM),
            typeof(FavouriteRootVM),
            typeof(FavouriteGroupVM),
            typeof(ContentTypeGroupVM),
            typeof(ContentTypeVM),
            typeof(ChoiceGroupVM),
            typeof(ChoiceVM),
            typeof(SPListItem),
            typeof(FileListItem),
            typeof(RecentFileItem),
            typeof(SPSearchResultItem),
            typeof(SlimListItem),
            typeof(DummyFileListItem),
            typeof(GroupBy),
            typeof(SPFileItem),
            typeof(SPFolderItem),
            typeof(RecycledFileItem),
            typeof(DummyVM),
            typeof(RecentFilesVM),
            typeof(RecentSearchesVM),
            typeof(RecentLocationsVM),
            typeof(RecentRootVM),
            typeof(WebVM),
            typeof(WebAppVM),
            typeof(ServersVM),
            typeof(SiteVM),
            typeof(TreeItemVM),
            typeof(SearchVM),
            typeof(SlimTreeItemVM),
            typeof(LiteFavouriteWebVM),
            typeof(LiteFavouriteListVM),
            typeof(LiteFavouriteFolderVM),
            typeof(LiteFavoriteSearchVM),
            typeof(ItemTermFilter),
            typeof(SPListFilter),
            typeof(SiteSearchResult),
            typeof(SearchFilter),
            typeof(TermSetVM),
            typeof(TermVM),
            typeof(ItemTermFilter),
            typeof(MetadataNavigationFilter),
            typeof(WPFExtensions.Search.SearchSelectField),
            typeof(WPFExtensions.Search.TextSearchControlDef),
            typeof(WPFExtensions.Search.TextHeaderSearchControlDef),
            typeof(WPFExtensions.Search.HiddenSearchControlDef),
            typeof(WPFExtensions.Search.BooleanSearchControlDef),
            typeof(WPFExtensions.Search.DefaultSearchControlDef),
            typeof(WPFExtensions.Search.DateSearchControlDef),
            typeof(WPFExtensions.Search.ChoiceSearchControlDef),
            typeof(WPFExtensions.Search.AdvancedBooleanSearchControlDef),
            typeof(WPFExtensions.Search.EnterpriseKeywordSearchControlDef),
            typeof(WPFExtensions.Search.TaxonomySearchControlDef),
            typeof(ContentTypeKeyFilter),
            typeof(ChoiceFilter),
            typeof(NumberFilter),
            typeof(UserFilter),
            typeof(DateTimeFilter),
            typeof(KeyFilterControlDefinition),
            typeof(TaxonomyKeyFilter),
            typeof(DMFItemsCollection),
            typeof(DMFLiteItemsCollection),
            typeof(ExpanderStack),
            typeof(MatchedRule),
            typeof(TreeViewMetadataNavigationSettings),
			typeof(SharingCapabilities),
            typeof(HubSiteVM),
            typeof(RestrictedSiteVM),
            typeof(LiteFavouriteSiteVM),
            typeof(NullFilter),
            typeof(RecentFilesItemFilter),
            typeof(RecycledItemFilter),
            typeof(SharedItemFilter)
        }).ToList();

        /// <summary>
        /// The provider argument is ignored, so every contract or member that names this method
        /// gets the same full list.
        /// </summary>
        public static IEnumerable<Type> GetKnownTypes(ICustomAttributeProvider provider)
        {
            // Returns the list built at initialisation, not a new copy.
            return s_knownTypes;
        }
    }
}
