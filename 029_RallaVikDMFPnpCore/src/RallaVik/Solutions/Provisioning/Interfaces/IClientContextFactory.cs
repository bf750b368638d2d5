using Microsoft.SharePoint.Client;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    /// <summary>
    /// Interface to create new ClientContext instances with.
    /// </summary>
    [ComVisible(true)]
    [Guid("9339648D-154C-4493-8A0F-BCD31BF5C02C")]
    public interface IClientContextFactory
    {
        /// <summary>
        /// Creates a new ClientContext for the specified site.
        /// </summary>
        ClientContext CreateClient(string url);
    }
}
