using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    /// <summary>
    /// Members take implicit values from zero, so inserting one shifts every later value.
    /// </summary>
    [ComVisible(true)]
    [Guid("A887CE89-62E5-4AD7-A804-DEFCD5B27742")]
    public enum LicenceStatus
    {
        /// <summary>
        /// Zero value, so an unset LicenceStatus reads as None rather than Valid.
        /// </summary>
        None,
        /// <summary>
        /// Licence is valid.
        /// </summary>
        Valid,
        /// <summary>
        /// Licence is expiring.
        /// </summary>
        IsExpiring,
        /// <summary>
        /// Licence has expired.
        /// </summary>
        Expired,
    }
}
