/*
 * Exposes a COM-visible SharePoint list contract whose only member is the list's Guid identifier.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.Extensibility
{
    [ComVisible(true)]
    [Guid("70945072-7E40-4C9F-A4AC-8E2A7EEB9BAE")]
    public interface ISPList
    {
        Guid Id { get; }
    }
}
