/*
 * The request for IProvisioningClient.AddToSiteCollection: option and package keys, the target
 * URL, and a Repair flag that none of the other add requests have.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("BF037929-0CBA-45EA-BBD3-DC597F01389B")]
    public interface ISpAddToSiteCollection
    {
        string OptionKey { get; set; }

        string PackageKey { get; set; }

        string Url { get; set; }

        bool Repair { get; set; }
    }
}
