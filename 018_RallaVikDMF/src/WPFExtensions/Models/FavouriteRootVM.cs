/*
 * Root node of the favourites tree, named from a localized resource, never reporting new content
 * and with empty URLs. EnsureGroupIDs walks every descendant depth-first and gives each
 * FavouriteGroupVM still holding an empty Guid a new one, leaving other nodes and existing IDs
 * unchanged.
 */
namespace RallaVik.DMF.WPFExtensions.Models;

public sealed class FavouriteRootVM : TreeItemVM
{
    public override bool HasNewContent
    {
        get => false;
        set => base.HasNewContent = value;
    }

    public override string WebUrl => string.Empty;

    public override string WebAppUrl => string.Empty;

    public void EnsureGroupIDs()
    {
        this.EnsureGroupIDs(this);
    }

    public void EnsureGroupIDs(TreeItemVM currentItem)
    {
        foreach (var item in currentItem.Children)
        {
            if (item is FavouriteGroupVM && item.ID == System.Guid.Empty)
            {
                item.ID = System.Guid.NewGuid();
            }

            this.EnsureGroupIDs(item);
        }
    }

    public FavouriteRootVM()
    {
        this.Name = DMFApplication.Current.GetStringResource("_DMF_P6_MyFavorites");
    }

    public override string SerializeForDiskSave()
    {
        return TreeItemBase.SerializeForDiskSave(this);
    }
}
