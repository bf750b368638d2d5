/*
 * The request for IProvisioningClient.CreateSite: option and package keys, a URL, a title, a
 * description, and an unsigned numeric language ID.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("C57C3ED1-866D-44C2-B018-E3D24C45B50F")]
    public interface ISpSite
    {
        string OptionKey { get; set; }

        string PackageKey { get; set; }

        string Url { get; set; }

        string Title { get; set; }

        string Description { get; set; }

        uint LanguageId { get; set; }
    }
}
