/*
 * Lists COM-visible kinds of favorite, implicitly numbered from Site 0 to DocumentSet 3.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.PushFavorites
{
    [Guid("D55A4150-521E-4C20-BA8C-F050B31B8598")]
    [ComVisible(true)]
    public enum FavoriteType
    {
        Site,
        Library,
        Folder,
        DocumentSet
    }
}
