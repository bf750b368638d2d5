/*
 * Distinguishes a single favorite from a group, stored as 0 and 1.
 */
namespace RallaVik.DMF.LocalService.Sync
{
    public enum FavoriteItemType
    {
        Favorite = 0,
        Group = 1
    }
}
