/*
 * Declares a COM-visible upload batch. It names the target server, web URL, list and path, and
 * holds the IFileUpload items. Cancel goes with a read-only Cancelled flag.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Profiling
{
    [ComVisible(true)]
    [Guid("9D1602F2-972B-44F4-805C-1AD7D5BA20F6")]
    public interface IFileUploader
    {
        bool Cancelled { get; }
        IEnumerable<IFileUpload> Items { get; }
        ISPList List { get; }
        string ListTitle { get; }
        string Path { get; }
        IServer Server { get; }
        string WebUrl { get; }
        void Cancel();
    }
}
