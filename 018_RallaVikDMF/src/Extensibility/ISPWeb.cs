using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents a SharePoint web.
    /// </summary>
    [ComVisible(true)]
    [Guid("80458640-BB44-432A-BC5E-9F75D3F9DE97")]
    public interface ISPWeb 
    {
        /// <summary>
        /// Gets the ID of the web.
        /// </summary>
        Guid Id { get; }

        /// <summary>
        /// Gets the web URL.
        /// </summary>
        string WebUrl { get; }

        /// <summary>
        /// Gets the title of the web.
        /// </summary>
        string Title { get; }

        /// <summary>
        /// Both change tokens are opaque strings; compare them only for equality.
        /// </summary>
        string ChangeToken { get; }

        long Children { get; }

        string SiteChangeToken { get; }

        Guid SiteId { get; }
    }
}
