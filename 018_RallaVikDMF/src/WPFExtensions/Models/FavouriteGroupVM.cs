/*
 * Turns pushed favourite groups into a tree of view models and serves as a group node in that
 * tree. FromGroup recurses through child groups first. It then adds each favourite and lite
 * favourite as a web, list, folder or document set node, using CreateTreeItemVM for the lite ones.
 * A favourite that fails is logged and skipped, so the rest of the group still loads.
 * HandleFolderUrlChange passes URL changes down to child containers, and
 * GetFavoriteAndGroupFromNode walks up from any node to the group that holds it.
 */
namespace RallaVik.DMF.WPFExtensions.Models;

using System.Linq;
using RallaVik.DMF.WPFExtensions.Interfaces;

public sealed class FavouriteGroupVM : TreeItemVM, IFolderVMContainer
{
    /// <summary>
    /// Group nodes never report new content: the getter always returns false, while a set still
    /// reaches the base property.
    /// </summary>
    public override bool HasNewContent
    {
        get => false;
        set => base.HasNewContent = value;
    }
    
    public bool IsRootNode { get; set; }

    public override bool HasChildren => this.Children.Count > 0;

    /// <summary>
    /// Groups have no web location, so both URLs are empty strings.
    /// </summary>
    public override string WebUrl => string.Empty;

    public override string WebAppUrl => string.Empty;

    public FavouriteGroupVM()
    {
    }

    /// <summary>
    /// Every group built through this constructor gets a new random ID, so two groups with the same
    /// name stay distinct.
    /// </summary>
    public FavouriteGroupVM(string name, bool isRootNode)
    {
        this.Name = name;
        this.IsRootNode = isRootNode;
        this.ID = System.Guid.NewGuid();
    }

    /// <summary>
    /// Recursively converts a pushed group into a non-root group node with IsPushFavourite set.
    /// Subgroups come first in name order, followed by favourites and lite favourites merged into
    /// one run ordered by name.
    /// </summary>
    public static FavouriteGroupVM FromGroup(RallaVik.DMF.Extensibility.PushFavorites.IGroup group)
    {
        var parent = new FavouriteGroupVM(group.Name, false) { IsPushFavourite = true };

        foreach (var g in group.Groups.OrderBy(x => x.Name))
        {
            parent.Children.Add(FromGroup(g));
        }

        // Both sequences are cast to object and merged so they sort together; Name is read through
        // dynamic because the two element types are only told apart further down.
        foreach (var child in group.Favorites.Cast<object>().Concat(group.LiteFavorites.Cast<object>()).OrderBy(x => (object)((dynamic)x).Name))
        {
            // The try sits inside the loop, so an exception from one favourite is logged and only
            // that entry is dropped.
            try
            {
                // Lite favourites are fully handled here; CreateTreeItemVM returns null for types
                // it does not map or on failure, and such entries are left out.
                if (child is RallaVik.DMF.Extensibility.PushFavorites.ILiteFavorite liteFavorite)
                {
                    var childVm = FavouriteGroupVM.CreateTreeItemVM(liteFavorite);
                    if (childVm != null)
                    {
                        parent.Children.Add(childVm);
                    }

                    continue;
                }
                
                // Anything that is neither a lite favourite nor a full favourite is ignored.
                if (child is not RallaVik.DMF.Extensibility.PushFavorites.IFavorite favorite)
                {
                    continue;
                }

                bool isLite;
                // The type string selects the node kind; a value that matches no case adds nothing
                // to the group.
                switch (favorite.Type)
                {
                    case "site":
                    case "litesite":
                    {
                        isLite = favorite.Type == "litesite";
                        // The web artifact is built from the favourite alone, with Children 1, the
                        // full permission mask and empty change tokens.
                        var webVm = new WebVM(new RallaVik.DMF.SharePointArtifacts.miveRenWeb
                        {
                            ID = favorite.WebID, SiteID = favorite.SiteID, FullPathString = favorite.SiteURL, DisplayText = favorite.WebTitle, Description = favorite.Description, Children = 1, ChangeToken = string.Empty, SiteChangeToken = string.Empty, EffectiveBasePermissions = RallaVik.DMF.SharePointArtifacts.SPBasePermissions.FullMask, IsLite = isLite
                        })
                        {
                            Name = favorite.Name, IsPushFavourite = true
                        };

                        parent.Children.Add(webVm);
                        break;
                    }
                    
                    case "doclib":
                    case "litedoclib":
                    {
                        isLite = favorite.Type == "litedoclib";
                        // Lite libraries use miveRenLiteList with Children 0, so they show no
                        // expander. Full libraries get 1.
                        RallaVik.DMF.SharePointArtifacts.miveRenList list = isLite ? new RallaVik.DMF.SharePointArtifacts.miveRenLiteList() : new RallaVik.DMF.SharePointArtifacts.miveRenList();
                        list.WebID = favorite.WebID;
                        list.SiteID = favorite.SiteID;
                        // The library URL goes through System.Uri, so a malformed LibraryURL
                        // throws here, lands in the catch and skips this favourite.
                        list.FullPathString = DMFUtilities.UrlUtility.GetUriString(new System.Uri(favorite.LibraryURL));
                        list.DisplayText = favorite.ListTitle;
                        list.Description = favorite.Description;
                        list.ID = favorite.ListID;
                        list.Children = !isLite ? 1 : 0;
                        list.DefaultViewTitle = favorite.DefaultView;
                        list.WebUrl = favorite.SiteURL;

                        var listVm = new ListVM(list)
                        {
                            Name = favorite.Name, IsPushFavourite = true
                        };

                        parent.Children.Add(listVm);
                        break;
                    }
                    
                    case "folder":
                    case "docset":
                    case "litefolder":
                    case "litedocset":
                    {
                        // Lite folders and document sets get a synthetic parent ListVM built from
                        // the favourite's list fields, with one child and the empty permission
                        // mask; it is handed to the node constructors below.
                        isLite = favorite.Type == "litefolder" || favorite.Type == "litedocset";

                        ListVM liteList = null;
                        if (isLite)
                        {
                            liteList = new ListVM(new RallaVik.DMF.SharePointArtifacts.miveRenLiteList(
                                favorite.WebID,
                                favorite.SiteID,
                                favorite.SiteURL,
                                favorite.ListTitle,
                                favorite.ListID,
                                favorite.Description,
                                DMFUtilities.UrlUtility.CreateUri(favorite.LibraryURL),
                                101,
                                RallaVik.DMF.SharePointArtifacts.SPBasePermissions.EmptyMask)
                            {
                                Children = 1
                            });
                        }

                        string folderUrl = favorite.LibraryURL.TrimEnd('/') + "/" + favorite.Folder.TrimStart('/');
                        var folder = new RallaVik.DMF.SharePointArtifacts.miveRenFolder
                        {
                            SiteID = favorite.SiteID, WebID = favorite.WebID, ListID = favorite.ListID, ListName = favorite.ListTitle, Children = 0, DisplayText = favorite.Name, FullPathString = folderUrl, HasDocumentSetContentType = false, SiteUrl = favorite.SiteURL, ItemId = favorite.ItemId, ID = favorite.FolderID, ISDocSet = favorite.Type == "docset" || favorite.Type == "litedocset"
                        };
                        if (isLite)
                        {
                            folder.Children = 1;
                        }

                        // ISDocSet, true for the docset and litedocset types, picks DocumentSetVM
                        // over FolderVM; in both branches lite entries also receive the synthetic
                        // list.
                        if (folder.ISDocSet)
                        {
                            DocumentSetVM docSetVm;
                            if (!isLite)
                            {
                                docSetVm = new DocumentSetVM(folder)
                                {
                                    Name = favorite.Name, IsPushFavourite = true, DefaultView = favorite.DefaultView
                                };
                            }
                            else
                            {
                                docSetVm = new DocumentSetVM(folder, liteList)
                                {
                                    Name = favorite.Name, IsPushFavourite = true, DefaultView = favorite.DefaultView
                                };
                            }

                            parent.Children.Add(docSetVm);
                        }
                        else
                        {
                            FolderVM folderVm;
                            if (!isLite)
                            {
                                folderVm = new FolderVM(folder)
                                {
                                    Name = favorite.Name, IsPushFavourite = true, DefaultView = favorite.DefaultView
                                };
                            }
                            else
                            {
                                folderVm = new FolderVM(folder, liteList)
                                {
                                    Name = favorite.Name, IsPushFavourite = true, DefaultView = favorite.DefaultView
                                };
                            }

                            parent.Children.Add(folderVm);
                        }

                        break;
                    }
                }
            }
            catch (System.Exception e)
            {
                // Name is read through dynamic with a null-conditional, so a null child logs an
                // empty name instead of throwing again.
                DMFUtilities.Trace.WriteWarning($"Exception occured while processing favourite: {(object)((dynamic)child)?.Name}: {e}");
            }
        }

        return parent;
    }

    /// <summary>
    /// Maps a lite favourite to a lightweight web, library or folder node built only from its Name
    /// and Path. Folder and DocumentSet share one node type and differ only by IsDocumentSet.
    /// Unmapped types and exceptions both yield null, which callers must check.
    /// </summary>
    public static TreeItemVM CreateTreeItemVM(RallaVik.DMF.Extensibility.PushFavorites.ILiteFavorite favorite)
    {
        try
        {
            switch (favorite.Type)
            {
                case RallaVik.DMF.Extensibility.PushFavorites.FavoriteType.Site:
                {
                    return new LiteFavouriteWebVM(favorite.Name, favorite.Path) { IsPushFavourite = true };
                }
                
                case RallaVik.DMF.Extensibility.PushFavorites.FavoriteType.Library:
                {
                    return new LiteFavouriteListVM(favorite.Name, favorite.Path) { IsPushFavourite = true };
                }
                
                case RallaVik.DMF.Extensibility.PushFavorites.FavoriteType.Folder:
                case RallaVik.DMF.Extensibility.PushFavorites.FavoriteType.DocumentSet:
                {
                    return new LiteFavouriteFolderVM(favorite.Name, favorite.Path) { IsPushFavourite = true, IsDocumentSet = favorite.Type == RallaVik.DMF.Extensibility.PushFavorites.FavoriteType.DocumentSet };
                }
            }
        }
        catch (System.Exception e)
        {
            // favorite?.Name keeps the warning itself from throwing when a null favourite is what
            // made the switch fail.
            DMFUtilities.Trace.WriteWarning($"Exception occured while processing favourite: {favorite?.Name}: {e}");
        }

        return null;
    }

    /// <summary>
    /// The clone starts as a new non-root group with the same name and its own new ID before
    /// ReflectionCopyProperties runs on it.
    /// </summary>
    public override object Clone()
    {
        var clone = new FavouriteGroupVM(this.Name, false);
        this.ReflectionCopyProperties(clone);
        return clone;
    }

    /// <summary>
    /// Only direct children that implement IFolderVMContainer are called; deeper levels are reached
    /// because each such child passes the call on, as this class and FolderGroupVM do.
    /// </summary>
    public void HandleFolderUrlChange(string fromUrl, string toUrl)
    {
        foreach (var target in this.Children)
        {
            if (target is IFolderVMContainer targetContainerVm)
            {
                targetContainerVm.HandleFolderUrlChange(fromUrl, toUrl);
            }
        }
    }

    /// <summary>
    /// Groups need no permission check: this returns true at once and never invokes
    /// afterValueCreationAction.
    /// </summary>
    internal override bool EnsureEffectiveBasePermissions(System.Action afterValueCreationAction)
    {
        return true;
    }
    
    /// <summary>
    /// Climbs from treeItem to the nearest FavouriteGroupVM ancestor and returns that group with
    /// the node just below it on the path. For Group &gt; Folder &gt; Subfolder, starting at
    /// Subfolder returns (Folder, Group). treeItem itself is never tested as a group, and (null,
    /// null) means no group was found above it.
    /// </summary>
    internal static (TreeItemVM groupMemberItem, FavouriteGroupVM favoritesGroup) GetFavoriteAndGroupFromNode(TreeItemVM treeItem)
    {
        var currentItem = treeItem;
        var parentItem = currentItem.FindParentTreeItemVmFromTree();
        while (parentItem != null)
        {
            if (parentItem is FavouriteGroupVM favoritesGroup)
            {
                return (currentItem, favoritesGroup);
            }

            currentItem = parentItem;
            parentItem = currentItem.FindParentTreeItemVmFromTree();
        }

        return (null, null);
    }
}
