/*
 * Per-component result: an optional string form of the component, its URL, a
 * ProvisionedComponentType value and the provisioned items, which start null until assigned.
 */
using System.Collections.Generic;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.Response { 
    public class ResultComponent : IResultComponent {
        public string? ComponentAsString { get; set; }
        public string Url { get; set; }
        public ProvisionedComponentType ComponentTypes { get; set; }
        public IEnumerable<IProvisionedComponent> ProvisionedComponents { get; set; }
    }
}
