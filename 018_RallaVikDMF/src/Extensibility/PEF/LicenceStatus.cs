/*
 * Lists COM-visible licence states with implicit values, Activated 0 through NotActivated 6, so
 * reordering them changes the stored numbers.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.PEF
{
    [Guid("223833D7-6DC3-48C6-85F6-855649D58224")]
    [ComVisible(true)]
    public enum LicenceStatus
    {
        Activated,
        Expired,
        NearExpiry,
        Unknown,
        DMForMessageNotFound,
        NotFound,
        NotActivated
    }
}
