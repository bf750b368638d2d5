using RallaVik.DMF.Interop.Cache;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.Utilities
{
    internal static partial class CommandUtility
    {
        internal static DMFCache CanExecuteCache { get; } = new DMFCache();

        /// <summary>
        /// Drops the cached can-execute answers, which are keyed by item path and menu label, so a changed library
        /// is checked again.
        /// </summary>
        internal static void RemoveListFromCaches(string listPath)
        {
            CanExecuteCache.Invalidate();
        }
    }
}
