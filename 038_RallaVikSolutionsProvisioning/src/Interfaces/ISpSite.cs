/*
 * COM-visible request to create a site, carrying option and package keys, Url, title, description
 * and a numeric LanguageId held as an unsigned 32-bit value.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("C57C3ED1-866D-44C2-B018-E3D24C45B50F")]
    [ComVisible(true)]
    public interface ISpSite
    {
        string OptionKey { get; set; }
        string PackageKey { get; set; }

        string Url { get; set; }

        string Title { get; set; }

        string Description { get; set; }

        UInt32 LanguageId { get; set; }
    }
}
