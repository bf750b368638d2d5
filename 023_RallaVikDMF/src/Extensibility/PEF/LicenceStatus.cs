using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.PEF
{
    /// <summary>
    /// Represents the state of a product licence. 
    /// </summary>
    [ComVisible(true)]
    [Guid("223833D7-6DC3-48C6-85F6-855649D58224")]
    public enum LicenceStatus
    {
        /// <summary>
        /// Exposed to COM, so the implicit member order fixes each value; insert new members only
        /// at the end.
        /// </summary>
        Activated,
        Expired,
        NearExpiry,
        Unknown,
        DMForMessageNotFound,
        NotFound,
        NotActivated
    }
}
