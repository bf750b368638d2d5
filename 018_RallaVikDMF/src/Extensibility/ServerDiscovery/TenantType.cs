/*
 * Lists COM-visible tenant kinds, implicitly numbered SharePointOnline 0, SharePointServer 1 and
 * Toy 2.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.ServerDiscovery
{
    [ComVisible(true)]
    [Guid("62DABB0A-7683-4D33-842C-CFB0A71931CE")]
    public enum TenantType
    {
        SharePointOnline,
        SharePointServer,
        Toy
    }
}
