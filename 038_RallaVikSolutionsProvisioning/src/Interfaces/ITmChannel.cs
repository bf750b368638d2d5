/*
 * COM-visible request to create a channel, carrying option and package keys, the target Url, a
 * display name and a description.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("171904C7-5AFD-4FD3-9B2F-688BCFC0AFC0")]
    [ComVisible(true)]
    public interface ITmChannel
    {
        string OptionKey { get; set; }
        string PackageKey { get; set; }

        string Url { get; set; }

        string DisplayName { get; set; }

        string Description { get; set; }
    }
}
