using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    /// <summary>
    /// Identifies a hub site by URL only. Both site collections and teams use it.
    /// </summary>
    [ComVisible(true)]
    [Guid("6F3501C7-78F4-422C-B3AB-ADFAA489B1F8")]
    public interface ISpHubSite
    {
        string Url { get; set; }
    }
}
