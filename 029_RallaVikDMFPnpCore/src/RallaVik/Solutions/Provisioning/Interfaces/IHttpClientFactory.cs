using System.Net.Http;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    /// <summary>
    /// Supplies HttpClient instances for Graph and SharePoint REST calls; exposed to COM under a
    /// fixed Guid.
    /// </summary>
    [ComVisible(true)]
    [Guid("3093BFEC-F746-425A-A7D0-3832C4F83F2B")]
    public interface IHttpClientFactory
    {
        /// <summary>
        /// Creates an HttpClient instance that works with the MS Graph service.
        /// </summary>
        HttpClient CreateGraphClient(string url);

        /// <summary>
        /// Creates an HttpClient instance that works with the SharePoint REST service.
        /// </summary>
        HttpClient CreateSharePointClient(string url);
    }
}
