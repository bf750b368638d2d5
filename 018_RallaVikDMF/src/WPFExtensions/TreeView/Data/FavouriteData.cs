/*
 * Provides a favourites lookup whose GetChildren returns null for every name.
 */
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.TreeView.Data
{
    class FavouriteData
    {
        public miveRenArtifact GetChildren(string name)
        {
            return null;
        }
    }
}
