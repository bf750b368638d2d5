/*
 * The request for IProvisioningClient.AddToSite, carrying an option key, a package key and the
 * target URL.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("4A7CD438-5103-414C-BD62-C398572802E6")]
    public interface ISpAddToSite
    {
        string OptionKey { get; set; }

        string PackageKey { get; set; }

        string Url { get; set; }
    }
}
