// Stand-in for the CSOM file transfer types (CheckinType, MoveOperations, FileInformation, FileCollectionAddParameters;
// SharePoint CSOM, not served here).
using System;
using System.IO;

namespace Microsoft.SharePoint.Client
{
    public enum CheckinType
    {
        MinorCheckIn = 0,
        MajorCheckIn = 1,
        OverwriteCheckIn = 2
    }

    [Flags]
    public enum MoveOperations
    {
        None = 0,
        Overwrite = 1
    }

    /// <summary>The answer of File.OpenBinaryDirect: the file's content as a stream.</summary>
    public sealed class FileInformation : IDisposable
    {
        internal FileInformation(Stream stream)
        {
            Stream = stream;
        }

        public Stream Stream { get; }

        public void Dispose() => Stream?.Dispose();
    }

    public class FileCollectionAddParameters
    {
        public bool Overwrite { get; set; }
    }
}
