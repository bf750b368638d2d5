namespace RallaVik.DMF.WPFExtensions.Utilities
{
    public static class FavouriteUtils
    {
        /// <summary>
        /// Marks the favourites as changed; the Outlook add-in then rebuilds its favourite mail
        /// folders from them (it reads the mark on its next sync).
        /// </summary>
        public static void SyncOutlookMapiFavorites()
        {
            DMFUtilities.DMFRegistryInterface.SetFavoritesRequireUpdateOn();
        }
    }
}
