using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    /// <summary>
    /// A blanket interface for objects in the package that have a key.
    /// </summary>
    [ComVisible(true)]
    [Guid("3547C2C7-3F57-4555-B964-FEDAEA0F3E4C")]
    public interface IPackageComponent
    {
        /// <summary>
        /// A unique key that identifies the component.
        /// </summary>
        string Key { get; set; }
    }
}
