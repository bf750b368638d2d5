/*
 * One part of a result: a text form, its URL, the component kinds it covers (a flags value, so it
 * can hold several), and the provisioned components it lists.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("343D8D74-E2D5-4F63-A15D-3FC64F71D45C")]
    public interface IResultComponent
    {
        string ComponentAsString { get; set; }

        string Url { get; set; }

        ProvisionedComponentType ComponentTypes { get; set; }

        IEnumerable<IProvisionedComponent> ProvisionedComponents { get; set; }
    }
}
