/*
 * COM-visible request carrying option and package keys plus the Url of the target site.
 */
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("4A7CD438-5103-414C-BD62-C398572802E6")]
    [ComVisible(true)]
    public interface ISpAddToSite
    {
        string OptionKey { get; set; }
        string PackageKey { get; set; }

        string Url { get; set; }
    }
}
