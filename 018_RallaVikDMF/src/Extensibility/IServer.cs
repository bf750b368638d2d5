using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
// ReSharper disable UnusedMember.Global
// ReSharper disable UnusedAutoPropertyAccessor.Global

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents a SharePoint or a File share Server.
    /// </summary>
    [ComVisible(true)]
    [Guid("1D65C72D-5950-4971-BCC5-7EEE76E0B62A")]
    public interface IServer : INotifyPropertyChanged
    {
        /// <summary>
        /// Gets the hide in treeview property since this is a data bound property we want to be able to track changes.
        /// </summary>
        bool HideInTreeView { get; }

        /// <summary>
        /// Gets the if the server is a 365 server property since this is a data bound property we want to be able to track changes.
        /// </summary>
        bool? Is365 { get; }

        /// <summary>
        /// Gets the URL/path of the server.  Typically SharePoint web app URL or file share UNC path.
        /// </summary>
        Uri Path { get; }

        /// <summary>
        /// Gets the timeout in seconds used when making server calls to this server.
        /// </summary>
        int Timeout { get; }

        /// <summary>
        /// Gets the display title for the server
        /// </summary>
        string Title { get; }

        /// <summary>
        /// A path relative to the server's host. When it is blank, subscriptions are read from Path
        /// itself.
        /// </summary>
        string SubscriptionsServerRelativePath { get; }
    }
}
