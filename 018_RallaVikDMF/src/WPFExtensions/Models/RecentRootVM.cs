/*
 * Root node for recent items: Recents holds the recent files, searches and locations nodes, which
 * the GetRecent*VM methods find by type, appending a new one when none is there and making sure
 * its item collection is not null. HasChildren is true only when one of those nodes actually has
 * items. Before disk save, each recent location item is prepared in turn, and then the base
 * preparation runs. CreateNew builds a root holding all three nodes.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

namespace RallaVik.DMF.WPFExtensions.Models
{
    public class RecentRootVM : TreeItemVM
    {
        public ObservableCollection<TreeItemVM> Recents { get; } = new ObservableCollection<TreeItemVM>();

        #region

        public override string WebUrl => string.Empty;
        public override string WebAppUrl => string.Empty;

        public override string Name
        {
            get
            {
                // The null-conditional steps give an empty name, rather than an exception, when
                // there is no Application or no "_DMF_PlatformLabel" resource.
                return Application.Current?.Resources["_DMF_PlatformLabel"]?.ToString() ?? string.Empty;
            }
        }

        public override bool HasChildren
        {
            get
            {
                // Only the three recent node types count, and only with items; for example, a
                // RecentFilesVM with zero files followed by a RecentSearchesVM with two searches
                // returns true at the second node.
                if (Recents.Count > 0)
                {
                    foreach (var recent in Recents)
                    {
                        switch (recent)
                        {
                            case RecentFilesVM file when file.RecentFiles.Count > 0:
                            case RecentLocationsVM location when location.RecentLocations.Count > 0:
                            case RecentSearchesVM searches when searches.RecentSearches.Count > 0:
                                return true;
                        }
                    }
                }

                return false;
            }
        }

        /// <summary>The recent searches (the RecentSearchesVM child's), as the local service reads and replaces them.</summary>
        public SearchVM[] RecentSearches
        {
            // Returns null rather than an empty array when there is no RecentSearchesVM or its
            // collection is null; otherwise it returns a new array built from the collection.
            get => Recents.OfType<RecentSearchesVM>().FirstOrDefault()?.RecentSearches?.ToArray();
            set
            {
                // Unlike the getter, this creates the RecentSearchesVM if it is missing, and a
                // null value just leaves the collection empty.
                var searches = GetRecentSearchesVM().RecentSearches;
                // The collection is cleared and refilled in place, so anything bound to it gets
                // Clear and Add notifications instead of losing track of a replaced object.
                searches.Clear();
                foreach (var search in value ?? new SearchVM[0]) searches.Add(search);
            }
        }

        public RecentFilesVM GetRecentFilesVM()
        {
            return GetRecentTypeT(NewRecentFilesVM, EnsureRecentFilesVmChildCollection);
        }

        private static RecentFilesVM NewRecentFilesVM()
        {
            return new RecentFilesVM();
        }

        /// <summary>
        /// RecentFiles has a public setter and may have been set to null; this restores an empty
        /// collection so callers can add to it directly.
        /// </summary>
        private static void EnsureRecentFilesVmChildCollection(RecentFilesVM parent)
        {
            if (parent.RecentFiles == null)
            {
                parent.RecentFiles = new ObservableCollection<Types.RecentFileItem>();             
            }
        }

        public RecentLocationsVM GetRecentLocationsVM()
        {
            return GetRecentTypeT(NewRecentLocationsVM, EnsureRecentLocationsVmChildCollection);
        }

        private static RecentLocationsVM NewRecentLocationsVM()
        {
            return new RecentLocationsVM();
        }

        private static void EnsureRecentLocationsVmChildCollection(RecentLocationsVM parent)
        {
            if (parent.RecentLocations == null)
            {
                parent.RecentLocations = new ObservableCollection<TreeItemVM>();
            }
        }

        public RecentSearchesVM GetRecentSearchesVM()
        {
            return GetRecentTypeT(NewRecentSearchesVM, EnsureRecentSearchesVmChildCollection);
        }

        private static RecentSearchesVM NewRecentSearchesVM()
        {
            return new RecentSearchesVM();
        }

        private static void EnsureRecentSearchesVmChildCollection(RecentSearchesVM parent)
        {
            if (parent.RecentSearches == null)
            {
                parent.RecentSearches = new ObservableCollection<SearchVM>();
            }
        }

        /// <summary>
        /// The pattern takes the first item that is a T, subclasses included; if there is none, the
        /// factory's new node is appended to Recents. The ensure step runs on found and created
        /// nodes alike, so the returned node's item collection is never null.
        /// </summary>
        private T GetRecentTypeT<T>(Func<T> createNewMethod, Action<T> ensureChildCollectionMethod)
            where T : TreeItemVM
        {
            if (Recents.FirstOrDefault(p => p is T) is not T result)
            {
                result = createNewMethod();
                Recents.Add(result);
            }

            ensureChildCollectionMethod(result);

            return result;
        }

        /// <summary>
        /// The collection initializer adds to the get-only Recents instance, in the order files,
        /// searches, locations.
        /// </summary>
        public static RecentRootVM CreateNew()
        {
            return new RecentRootVM
            {
                Recents =
                {
                    new RecentFilesVM(),
                    new RecentSearchesVM(),
                    new RecentLocationsVM()
                }
            };
        }

        protected override void PrepForDiskSave()
        {
            // The property pattern matches the first RecentLocationsVM only when its
            // RecentLocations is not null; a null list goes straight to the base call.
            if (Recents.Where(p => p is RecentLocationsVM).FirstOrDefault(p => p is RecentLocationsVM) is RecentLocationsVM
                {
                    RecentLocations: not null
                } vm)
            {
                foreach (var locationTreeItemVm in vm.RecentLocations)
                {
                    PrepVmForDiskSave(locationTreeItemVm);
                }
            }

            base.PrepForDiskSave();
        }

        public override string SerializeForDiskSave()
        {
            return SerializeForDiskSave(this);
        }

        #endregion
    }
}
