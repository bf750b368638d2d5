/*
 * COM-visible request to create a list, carrying option and package keys, the target Url, a name
 * and a description.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("48F20478-2D82-43D2-8E02-FDA6FCC388AC")]
    [ComVisible(true)]
    public interface ISpList
    {
        string OptionKey { get; set; }
        string PackageKey { get; set; }

        string Url { get; set; }

        string Name { get; set; }

        string Description { get; set; }
    }
}
