/*
 * Describes one provisioned item to COM callers: its kind as flags, a Guid identifier, a separate
 * string identifier in NonGuidId, and its URL.
 */
using System;
using System.Runtime.InteropServices;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("3737D0C6-CAF0-4CEA-A65B-E8F7FDC04DDA")]
    public interface IProvisionedComponent
    {
        ProvisionedComponentType ComponentType { get; set; }

        Guid Id { get; set; }

        string NonGuidId { get; set; }

        string Url { get; set; }
    }
}
