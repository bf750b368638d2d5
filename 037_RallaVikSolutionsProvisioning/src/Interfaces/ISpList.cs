/*
 * The request for IProvisioningClient.CreateList, giving option and package keys, a URL, and the
 * new list's name and description.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("48F20478-2D82-43D2-8E02-FDA6FCC388AC")]
    public interface ISpList
    {
        string OptionKey { get; set; }

        string PackageKey { get; set; }

        string Url { get; set; }

        string Name { get; set; }

        string Description { get; set; }
    }
}
