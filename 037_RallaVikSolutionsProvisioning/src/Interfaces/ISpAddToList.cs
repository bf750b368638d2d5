/*
 * The request for IProvisioningClient.AddToList, carrying an option key, a package key and the
 * target URL.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("892C9DEF-9566-45B3-8EF8-861D35260DAB")]
    public interface ISpAddToList
    {
        string OptionKey { get; set; }

        string PackageKey { get; set; }

        string Url { get; set; }
    }
}
