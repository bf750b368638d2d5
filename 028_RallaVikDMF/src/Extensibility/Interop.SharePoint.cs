/*
 * Exposes a web's ID, URL, title, change tokens, child count and site ID as read-only COM
 * properties.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// With ComImport, TypeIdentifier makes interfaces equivalent by this GUID.
    /// </summary>
    [ComImport, Guid("80458640-BB44-432A-BC5E-9F75D3F9DE97"), TypeIdentifier]
    public interface ISPWeb
    {
        Guid Id { get; }

        string WebUrl { get; }

        string Title { get; }

        string ChangeToken { get; }

        long Children { get; }

        string SiteChangeToken { get; }

        Guid SiteId { get; }
    }

}
#pragma warning restore CA2326
#pragma warning restore CA2327
#pragma warning restore CA2328
