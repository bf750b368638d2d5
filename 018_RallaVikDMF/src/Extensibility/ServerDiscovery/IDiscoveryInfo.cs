/*
 * Declares the read-only COM-visible result of tenant discovery. It covers the tenant id and type,
 * the root, my-site host and personal URIs, the token cache file path and the organization display
 * name.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.ServerDiscovery
{
    [ComVisible(true)]
    [Guid("1497489F-2E51-4DBC-A58F-C258965CC497")]
    public interface IDiscoveryInfo
    {
        Guid TenantId { get; }
        TenantType TenantType { get; }
        Uri RootSiteUri { get; }
        Uri MySiteHostUri { get; }
        Uri PersonalUri { get; }
        string TokenCacheFilePath { get; }
        string OrganizationDisplayName { get; }
    }
}
