/*
 * Record of one provisioned item: its component type, a Guid Id that stays Guid.Empty unless set,
 * a separate string NonGuidId, and a URL.
 */
using System;
using RallaVik.Solutions.Provisioning.Interfaces;
namespace RallaVik.Solutions.Provisioning.Shared.Domain.Response { 
    public class ProvisionedComponent : IProvisionedComponent {
        public ProvisionedComponentType ComponentType { get; set; }
        public Guid Id { get; set; } = Guid.Empty;
        public string NonGuidId { get; set; }
        public string Url { get; set; }
    }
}
