/*
 * Tells whether the prompter's current values belong to its first pending item.
 */
using RallaVik.DMF.Extensibility.Profiling;
using System.Collections;
using System.Linq;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    internal static class IMetadataPrompterExtensions
    {
        /// <summary>
        /// Finds the pending item whose Values equals the prompter's Values using ==, then checks
        /// that it sits at index 0. A null pending list gives false, and PendingItems must
        /// implement IList for the cast.
        /// </summary>
        internal static bool IsFirstItem(this IMetadataPrompter prompter)
        {
            var firstPendingItem = prompter.PendingItems?.FirstOrDefault(x => x.Values == prompter.Values);
            return firstPendingItem != null && ((IList)prompter.PendingItems).IndexOf(firstPendingItem) == 0;
        }
    }
}
