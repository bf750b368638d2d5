/*
 * Returns the first Outlook items or explorer object registered on an add-in module, or a newly
 * built default when the module's collection is null or empty.
 */
using System.Linq;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Outlook;

namespace RallaVik.DMF.OutlookShared
{
    public static class DmfAddInModuleExtensions
    {
        public static IOutlookItems GetOutlookItems(this IDmfAddInModule addIn)
        {
            // The null check runs first so that Any() is never called on a null collection.
            if (addIn.OutlookItems != null && addIn.OutlookItems.Any())
            {
                return addIn.OutlookItems.First();
            }

            // A separate default instance is created on every call that finds nothing.
            return new OutlookItems();
        }

        public static IOutlookExplorer GetClsOutlookExplorer(this IDmfAddInModule addIn)
        {
            if (addIn.OutlookExplorerObj != null && addIn.OutlookExplorerObj.Any())
            {
                return addIn.OutlookExplorerObj.First();
            }

            // Like the items fallback, this returns a new instance per call, not a shared one.
            return new ClsOutlookExplorerExtension();
        }
    }
}
