/*
 * The licence states exposed to COM. None is zero, so it is the default value of an unset field.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("A887CE89-62E5-4AD7-A804-DEFCD5B27742")]
    public enum LicenceStatus
    {
        None,
        Valid,
        IsExpiring,
        Expired,
        Invalid
    }
}
