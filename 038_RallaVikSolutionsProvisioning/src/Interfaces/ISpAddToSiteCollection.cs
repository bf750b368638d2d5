/*
 * COM-visible request carrying option and package keys, the Url of the target site collection, and
 * a Repair flag.
 */
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("BF037929-0CBA-45EA-BBD3-DC597F01389B")]
    [ComVisible(true)]
    public interface ISpAddToSiteCollection
    {
        string OptionKey { get; set; }
        string PackageKey { get; set; }

        string Url { get; set; }

        bool Repair { get; set; }
    }
}
