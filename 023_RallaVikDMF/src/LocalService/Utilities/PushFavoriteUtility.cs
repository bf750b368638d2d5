/*
 * Merges favourite groups pushed by a provider into a tree of favourite view models. AddFavorites
 * appends converted provider groups in name order. ProcessPushFavoritesIncremental compares a
 * parent's existing pushed groups with a new pushed set by case-insensitive name, passes additions
 * and removals to ProcessPushFavoriteGroupChanges, then compares leaf favourites by path and item
 * type and recurses into nested groups. A removed group that still holds a non-pushed item at any
 * depth is kept and only stripped of pushed content. Exceptions are traced and swallowed, mostly
 * per group, so one bad group does not stop the rest.
 */
namespace RallaVik.DMF.LocalService.Utilities
{
    using Extensibility.PushFavorites;
    using RallaVik.DMF.WPFExtensions.Models;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public static class PushFavoriteUtility
    {
        public static void AddFavorites(IEnumerable<IGroup> providerFavorites, List<FavouriteGroupVM> favorites)
        {
            if (providerFavorites == null)
                return;

            if (favorites == null)
                favorites = new List<FavouriteGroupVM>();

            // Groups are appended sorted by Name, and each conversion has its own try block, so a
            // group that fails to convert is traced and skipped while the others are still added.
            foreach (var group in providerFavorites.OrderBy(x => x.Name))
            {
                try
                {
                    favorites.Add(FavouriteGroupVM.FromGroup(group));
                }
                catch (Exception e)
                {
                    DMFUtilities.Trace.WriteError(e);
                }
            }
        }

        public static void ProcessPushFavoritesIncremental(FavouriteGroupVM parentGroup, IEnumerable<FavouriteGroupVM> pushedGroups)
        {
            try
            {
                // This query is deferred, so each later use (including the lookup inside the loop)
                // re-reads parentGroup.Children as it is after the inserts and removals below.
                var existingPushedGroups = parentGroup.Children
                    .Where(x => x.IsPushFavourite && x is FavouriteGroupVM)
                    .Cast<FavouriteGroupVM>();

                var itemsToInsert = pushedGroups.Where(x =>
                    !existingPushedGroups.Any(g => string.Equals(g.Name, x.Name, StringComparison.OrdinalIgnoreCase))).ToList();

                var itemsToRemove = existingPushedGroups.Where(x =>
                    !pushedGroups.Any(g => string.Equals(g.Name, x.Name, StringComparison.OrdinalIgnoreCase))).ToList();

                // Pushed groups whose name already exists are not replaced; their contents are
                // compared against the existing group further down.
                var modifiedGroups = pushedGroups.Where(x =>
                    existingPushedGroups.Any(g => string.Equals(g.Name, x.Name, StringComparison.OrdinalIgnoreCase))).ToList();

                if (itemsToInsert.Any() || itemsToRemove.Any())
                {
                    ProcessPushFavoriteGroupChanges(parentGroup, itemsToInsert, itemsToRemove);
                }

                foreach (var group in modifiedGroups)
                {
                    try
                    {
                        var existingGroup = existingPushedGroups.FirstOrDefault(x => string.Equals(x.Name, group.Name, StringComparison.OrdinalIgnoreCase));
                        if (group.Children == null || existingGroup == null || existingGroup.Children == null)
                            continue;

                        // Leaf favourites match when their paths are equal ignoring case and their
                        // BaseItemType is the same, so the same path with a different item type
                        // counts as one removal plus one insertion.
                        var pushedFavorites = group.Children.Where(x => x.IsPushFavourite && !(x is FavouriteGroupVM));
                        var existingPushedFavorites = existingGroup.Children.Where(x => x.IsPushFavourite && !(x is FavouriteGroupVM));

                        var favoritesToInsert = pushedFavorites.Where(x =>
                            !existingPushedFavorites.Any(g => string.Equals(g.Path, x.Path, StringComparison.OrdinalIgnoreCase) &&
                            g.BaseItemType == x.BaseItemType)).ToList();

                        var favoritesToRemove = existingPushedFavorites.Where(x =>
                            !pushedFavorites.Any(g => string.Equals(g.Path, x.Path, StringComparison.OrdinalIgnoreCase) &&
                            g.BaseItemType == x.BaseItemType)).ToList();

                        if (favoritesToInsert.Any() || favoritesToRemove.Any())
                        {
                            ProcessPushFavoriteGroupChanges(existingGroup, favoritesToInsert, favoritesToRemove);
                        }

                        var containedGroups = group.Children
                            .Where(x => x.IsPushFavourite && x is FavouriteGroupVM)
                            .Cast<FavouriteGroupVM>()
                            .ToList();

                        // Nested pushed groups are reconciled recursively, with the existing group
                        // as the new parent.
                        ProcessPushFavoritesIncremental(existingGroup, containedGroups);
                    }
                    catch (Exception e)
                    {
                        DMFUtilities.Trace.WriteError(e);
                    }
                }
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
        }

        private static void ProcessPushFavoriteGroupChanges(FavouriteGroupVM group, IEnumerable<TreeItemVM> itemsToInsert, IEnumerable<TreeItemVM> itemsToRemove)
        {
            // Removals run before insert positions are computed, so indexes are based on the
            // trimmed list.
            foreach (var item in itemsToRemove)
            {
                // A removed group that still holds a non-pushed item somewhere below is kept and
                // only pruned.
                if (item is FavouriteGroupVM subGroup && AnyNonPushFavoriteChildren(subGroup))
                {
                    TrimPushedChildren(subGroup);
                    continue;
                }
                group.Children.Remove(item);
            }

            // Target order sorts by name, then puts groups (Key true) ahead of other items,
            // keeping name order within each part. Example: children [GroupB, c] plus inserts
            // [GroupA, a] give [GroupA, GroupB, a, c].
            var fullList = group.Children.Concat(itemsToInsert).OrderBy(x => x.Name)
                .GroupBy(x => x is FavouriteGroupVM).OrderByDescending(g => g.Key)
                .SelectMany(x => x).ToList();

            // Inserting in ascending target index means each earlier insert has already shifted
            // later positions. In the example, GroupA goes to 0 and then a goes to 2. An index
            // past the end is appended.
            foreach (var item in itemsToInsert.OrderBy(x => fullList.IndexOf(x)).ToList())
            {
                var insertIndex = fullList.IndexOf(item);
                if (insertIndex < group.Children.Count)
                {
                    group.Children.Insert(insertIndex, item);
                }
                else
                {
                    group.Children.Add(item);
                }
            }
        }

        /// <summary>
        /// The first pass drops pushed leaves and pushed groups without non-pushed descendants. The
        /// surviving pushed groups are then trimmed recursively.
        /// </summary>
        private static void TrimPushedChildren(FavouriteGroupVM group)
        {
            if (group.Children == null)
                return;

            group.Children.Where(x =>
                x.IsPushFavourite && (!(x is FavouriteGroupVM) || !AnyNonPushFavoriteChildren(x as FavouriteGroupVM))).ToList()
                .ForEach(x => group.Children.Remove(x));

            group.Children.Where(x => x.IsPushFavourite && x is FavouriteGroupVM).Cast<FavouriteGroupVM>().ToList().ForEach(TrimPushedChildren);
        }

        /// <summary>
        /// Performs a depth-first search that returns true as soon as any item at any depth is not
        /// pushed. A null Children collection counts as having none.
        /// </summary>
        private static bool AnyNonPushFavoriteChildren(FavouriteGroupVM group)
        {
            if (group.Children == null)
                return false;

            if (group.Children.Any(x => !x.IsPushFavourite))
                return true;

            foreach (var child in group.Children.Where(x => x is FavouriteGroupVM).Cast<FavouriteGroupVM>())
            {
                if (AnyNonPushFavoriteChildren(child))
                    return true;
            }

            return false;
        }
    }
}
