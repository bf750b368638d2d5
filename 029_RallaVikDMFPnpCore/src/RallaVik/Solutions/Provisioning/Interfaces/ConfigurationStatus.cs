/*
 * COM-visible classification of a solution configuration as built-in or custom.
 */
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("89348467-3C08-41DF-BBD5-277274BCA63E")]
    public enum ConfigurationStatus
    {
        /// <summary>
        /// Value zero, the enum's default.
        /// </summary>
        BuiltIn,
        Custom,
    }
}
