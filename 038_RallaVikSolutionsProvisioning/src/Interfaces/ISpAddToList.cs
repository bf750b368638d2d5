/*
 * COM-visible request carrying option and package keys plus the Url of the target list.
 */
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("892C9DEF-9566-45B3-8EF8-861D35260DAB")]
    [ComVisible(true)]
    public interface ISpAddToList
    {
        string OptionKey { get; set; }
        string PackageKey { get; set; }

        string Url { get; set; }
    }
}
