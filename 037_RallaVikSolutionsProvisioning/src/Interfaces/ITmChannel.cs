/*
 * The request for IProvisioningClient.CreateChannel, giving option and package keys, a URL, and
 * the channel's display name and description.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("171904C7-5AFD-4FD3-9B2F-688BCFC0AFC0")]
    public interface ITmChannel
    {
        string OptionKey { get; set; }

        string PackageKey { get; set; }

        string Url { get; set; }

        string DisplayName { get; set; }

        string Description { get; set; }
    }
}
