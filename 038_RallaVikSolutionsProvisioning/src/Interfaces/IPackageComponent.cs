/*
 * COM-visible pairing of a component key with its ProvisionedComponentType flag, used in a
 * document set's Components array.
 */
using RallaVik.Solutions.Provisioning.Interfaces;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("3547C2C7-3F57-4555-B964-FEDAEA0F3E4C")]
    [ComVisible(true)]
    public interface IPackageComponent
    {
        ProvisionedComponentType ComponentType { get; set; }

        string Key { get; set; }
    }
}
