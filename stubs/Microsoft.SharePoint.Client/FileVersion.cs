// Stand-in for Microsoft.SharePoint.Client.FileVersion(Collection) (SharePoint CSOM, not served here): the earlier
// versions of a file of the in-memory farm, kept when the file is checked in or its content replaced.
using System;

namespace Microsoft.SharePoint.Client
{
    public class FileVersion : ClientObject
    {
        public FileVersion(ClientRuntimeContext context) : base(context)
        {
        }

        public int ID { get; internal set; }

        public string VersionLabel { get; internal set; }

        /// <summary>The version's URL relative to the web: _vti_history/{ID}/{file path in the web}.</summary>
        public string Url { get; internal set; }

        public DateTime Created { get; internal set; }

        public User CreatedBy { get; internal set; }

        public string CheckInComment { get; internal set; }

        public bool IsCurrentVersion { get; internal set; }

        public int Size => Content?.Length ?? 0;

        private byte[] _content;

        /// <summary>The content; a version read from a server (ServerFarm) fetches it on first use.</summary>
        internal byte[] Content
        {
            get => _content ?? (_content = ContentSource?.Invoke());
            set => _content = value;
        }

        internal Func<byte[]> ContentSource { get; set; }

        public ClientResult<System.IO.Stream> OpenBinaryStream() => new ClientResult<System.IO.Stream>(new System.IO.MemoryStream(Content ?? new byte[0], false));
    }

    public class FileVersionCollection : ClientObjectCollection<FileVersion>
    {
        public FileVersionCollection(ClientRuntimeContext context) : base(context)
        {
        }
    }
}
