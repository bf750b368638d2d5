/*
 * Lists kinds of favorite target, from sites down to folders, document sets and searches, with
 * fixed values.
 */
namespace RallaVik.DMF.LocalService.Sync
{
    public enum FavoriteType
    {
        Site = 0,
        TeamsSite = 1,
        PersonalSite = 2,
        Web = 3,
        Library = 4,
        Folder = 5,
        DocumentSet = 6,
        Search = 7
    }
}
