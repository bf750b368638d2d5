/*
 * A package component key attached to a document set; OperationHelper creates it with
 * ComponentType None.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
{
    public class DocumentSetComponent : IPackageComponent
    {
        public string Key { get; set; }
        public ProvisionedComponentType ComponentType { get; set; }
    }
}
