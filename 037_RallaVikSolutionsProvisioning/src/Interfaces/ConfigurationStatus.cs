/*
 * Enum telling whether configuration data is the shipped built-in set or a custom set.
 */
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces {
    [Guid("89348467-3C08-41DF-BBD5-277274BCA63E")]
    public enum ConfigurationStatus {
        BuiltIn,
        Custom
    }
}
