/*
 * Converts between the local service's favorites tree and the IGroup/LiteFavorite model.
 * GetFavorites reads the tree through LocalServiceNoCallback and copies its first favorite group
 * branch into FavoriteGroup objects. SetFavorites reads the same tree and merges an incoming group
 * into that first group node. It then writes the whole root back, asks the service to publish the
 * updates and syncs Outlook MAPI favorites. Two switch helpers map between TreeItemTypes and
 * FavoriteType, throwing for unmapped values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DMFUtilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.PushFavorites;
using static RallaVik.DMF.ServiceProxy.LocalServiceClient;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.Interop.Favorites
{
  public static class FavoriteManager
  {
    #region Internal Methods

    public static IGroup GetFavorites()
    {
      FavouriteRootVM favoriteRootVM = null;
      LocalServiceNoCallback.RunOnChannel(proxy => favoriteRootVM = proxy.GetFavorites(false));

      // Only the first FavouriteGroupVM child of the root is copied, and any other root children
      // are ignored. With none, an empty group with an empty name and Guid.Empty is returned.
      TreeItemVM groupRootNode = favoriteRootVM.Children.OfType<FavouriteGroupVM>().FirstOrDefault();
      if (groupRootNode == null)
        return new FavoriteGroup();

      var favoriteGroup = new FavoriteGroup(groupRootNode.Name, groupRootNode.ID);
      AddFavoriteNodesToGroup(favoriteGroup, groupRootNode.Children);
      Trace.WriteInformation($"GetFavorites called. Returning favorites group '{favoriteGroup.Name}'." +
                             $" There are ({favoriteGroup.Groups.Count}) groups and ({favoriteGroup.LiteFavorites.Count}) lite favorites at the top level.");

      return favoriteGroup;
    }

    public static void SetFavorites(IGroup favorites)
    {
      Trace.WriteInformation($"SetFavorites called with favorites group '{favorites.Name}'." +
                             $" There are ({favorites.Groups.Count()}) groups and ({favorites.LiteFavorites.Count()}) lite favorites at the top level.");

      FavouriteRootVM favoriteRootVM = null;
      LocalServiceNoCallback.RunOnChannel(proxy => favoriteRootVM = proxy.GetFavorites(false));

      // Same first-group rule as GetFavorites; without such a node nothing is written, published
      // or synced.
      var favoriteTreeNode = favoriteRootVM.Children.FirstOrDefault(x => x is FavouriteGroupVM);
      if (favoriteTreeNode == null)
        return;
      // The merge edits favoriteRootVM in place, which is why the whole root is sent back. The
      // steps then run in turn: write, publish, Outlook sync.
      UpdateFavorites(favorites, favoriteTreeNode);
      LocalServiceNoCallback.RunOnChannel(proxy => proxy.UpdateFavorites(favoriteRootVM, true));
      LocalServiceNoCallback.RunOnChannel(proxy => proxy.OnPublishFavouriteUpdates());
      FavouriteUtils.SyncOutlookMapiFavorites();
    }

    #endregion

    #region Private Methods

    /// <summary>
    /// Recurses depth first: each FavouriteGroupVM becomes a nested FavoriteGroup filled from its
    /// children, and every other kept node becomes a LiteFavorite. The filter applies at every
    /// level, so a skipped node loses its whole subtree. A kept node whose item type
    /// CreateLiteFavorite cannot map throws ArgumentOutOfRangeException out of the whole call.
    /// </summary>
    private static void AddFavoriteNodesToGroup(FavoriteGroup favoriteGroup,
                                                IEnumerable<TreeItemVM> favorites)
    {
      // Pushed favorites and searches are skipped.
      // We do not want to pollute SharePoint stored group data with environment specific data.
      foreach (var treeItem in favorites.Where(x => !x.IsPushFavourite && !(x is SearchVM)))
      {
        var listItem = treeItem as FavouriteGroupVM;
        if (listItem != null)
        {
          var group = new FavoriteGroup(treeItem.Name, treeItem.ID);
          AddFavoriteNodesToGroup(group, treeItem.Children);
          favoriteGroup.Groups.Add(group);
        }
        else
        {
          var liteFavorite = CreateLiteFavorite(treeItem);
          favoriteGroup.LiteFavorites.Add(liteFavorite);
        }
      }
    }

    /// <summary>
    /// Merges rather than replaces: tree nodes that match nothing in favoriteGroup stay. A matching
    /// node for a lite favorite is removed first, and a fresh node is appended, so an existing
    /// favorite moves to the end of its siblings.
    /// </summary>
    private static void UpdateFavorites(IGroup favoriteGroup, TreeItemVM favoriteTreeNode)
    {
      foreach (var liteFavorite in favoriteGroup.LiteFavorites)
      {
        RemoveOutdatedFavorites(liteFavorite, favoriteTreeNode);
        SlimTreeItemVM node = CreateSlimTreeNodeFromLiteFavorite(liteFavorite);
        favoriteTreeNode.Children.Add(node);
      }

      foreach (var group in favoriteGroup.Groups)
      {
        // A group matches only on both Name and Id, so a renamed group, or one with another Id,
        // gets a new node beside the old one.
        var groupNode = favoriteTreeNode.Children.FirstOrDefault(x => x is FavouriteGroupVM &&
                                                                      x.Name == group.Name && x.ID == group.Id) as FavouriteGroupVM;
        if (groupNode == null)
        {
          // Only Name is set on the new node; group.Id is not copied to it.
          groupNode = new FavouriteGroupVM {Name = group.Name};
          favoriteTreeNode.Children.Add(groupNode);
        }

        UpdateFavorites(group, groupNode);
      }
    }

    /// <summary>
    /// Keeps the tree item's ID so that RemoveOutdatedFavorites can find the same node again when
    /// favorites are written back.
    /// </summary>
    private static LiteFavorite CreateLiteFavorite(IDMFTreeViewItem favorite)
    {
      FavoriteType favoriteType = GetFavoriteTypeFromTreeItemType(favorite.BaseItemType);
      return new LiteFavorite(favorite.Name, favorite.Path, favoriteType, favorite.ID);
    }

    /// <summary>
    /// Removes at most one node: the first child with the same Name and Id whose item type maps
    /// back to the favorite's type. For example, a Site favorite matches a Site, SiteCollection or
    /// WebApplication node.
    /// </summary>
    private static void RemoveOutdatedFavorites(ILiteFavorite liteFavorite, TreeItemVM favoriteTreeNode)
    {
      var treeItemTypes = GetTreeItemTypesFromFavoriteType(liteFavorite.Type);

      var nodeToRemove = favoriteTreeNode.Children.FirstOrDefault(x => x.Name == liteFavorite.Name &&
                                                                       x.ID == liteFavorite.Id &&
                                                                       treeItemTypes.Any(t => t == x.BaseItemType));
      favoriteTreeNode.Children.Remove(nodeToRemove);
    }

    /// <summary>
    /// WebApplication, SiteCollection and Site all collapse to Site, so the reverse helper below
    /// lists all three when matching.
    /// </summary>
    private static FavoriteType GetFavoriteTypeFromTreeItemType(TreeItemTypes treeItemType)
    {
      switch (treeItemType)
      {
        case TreeItemTypes.WebApplication:
        case TreeItemTypes.SiteCollection:
        case TreeItemTypes.Site:
          return FavoriteType.Site;
        case TreeItemTypes.Library:
          return FavoriteType.Library;
        case TreeItemTypes.Folder:
          return FavoriteType.Folder;
        case TreeItemTypes.DocumentSet:
          return FavoriteType.DocumentSet;
        default:
          throw new ArgumentOutOfRangeException(nameof(treeItemType), treeItemType, null);
      }
    }

    private static IEnumerable<TreeItemTypes> GetTreeItemTypesFromFavoriteType(FavoriteType favoriteType)
    {
      switch (favoriteType)
      {
        case FavoriteType.Site:
          return new List<TreeItemTypes> {TreeItemTypes.Site, TreeItemTypes.SiteCollection, TreeItemTypes.WebApplication};
        case FavoriteType.Library:
          return new List<TreeItemTypes> {TreeItemTypes.Library};
        case FavoriteType.DocumentSet:
          return new List<TreeItemTypes> {TreeItemTypes.DocumentSet};
        case FavoriteType.Folder:
          return new List<TreeItemTypes> {TreeItemTypes.Folder};
        default:
          throw new ArgumentOutOfRangeException(nameof(favoriteType), favoriteType, null);
      }
    }

    /// <summary>
    /// Folder and DocumentSet share LiteFavouriteFolderVM and differ only by IsDocumentSet; none of
    /// these constructors receives the Id.
    /// </summary>
    private static SlimTreeItemVM CreateSlimTreeNodeFromLiteFavorite(ILiteFavorite liteFavorite)
    {
      switch (liteFavorite.Type)
      {
        case FavoriteType.Site:
          return new LiteFavouriteWebVM(liteFavorite.Name, liteFavorite.Path);
        case FavoriteType.Library:
          return new LiteFavouriteListVM(liteFavorite.Name, liteFavorite.Path);
        case FavoriteType.Folder:
        case FavoriteType.DocumentSet:
          return new LiteFavouriteFolderVM(liteFavorite.Name, liteFavorite.Path)
          {
            IsDocumentSet = liteFavorite.Type == FavoriteType.DocumentSet
          };
        default:
          throw new ArgumentOutOfRangeException(nameof(liteFavorite.Type), liteFavorite.Type, null);
      }
    }

    #endregion
  }
}
