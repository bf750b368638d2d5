// Stand-in only (no Office type): what the Word, Excel and PowerPoint stand-ins hold in memory for an open document,
// and the SharePoint library that web documents come from.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    public abstract class DocumentStandIn
    {
        protected DocumentStandIn(string fullName)
        {
            FullName = fullName;
            foreach (var name in new[] { "Title", "Keywords" })
                BuiltInProperties.Add(name, false, MsoDocProperties.msoPropertyTypeString, "", null);
        }

        public string FullName { get; protected set; }

        public string Name => FullName.Substring(FullName.LastIndexOfAny(new[] { '/', '\\' }) + 1);

        public bool IsWebDocument => FullName.StartsWith("http://", StringComparison.OrdinalIgnoreCase)
            || FullName.StartsWith("https://", StringComparison.OrdinalIgnoreCase);

        /// <summary>The library entry of a web document; null for a local file.</summary>
        public LibraryFile LibraryFile => IsWebDocument ? LibraryFile.Get(FullName) : null;

        /// <summary>False once the document has unsaved changes.</summary>
        public bool Saved { get; set; } = true;

        /// <summary>A web document is read-only until it is checked out.</summary>
        public bool ReadOnly => IsWebDocument && !LibraryFile.CheckedOut;

        public DocumentPropertiesClass BuiltInProperties { get; } = new DocumentPropertiesClass();

        public DocumentPropertiesClass CustomProperties { get; } = new DocumentPropertiesClass();

        public CustomXMLPartsClass CustomXMLParts { get; } = new CustomXMLPartsClass();

        public bool CanCheckIn() => IsWebDocument && LibraryFile.CheckedOut;

        public void Save() => Saved = true;

        /// <summary>Saves under the name; to a web address, as Office does, the file goes to the server (HTTP PUT).</summary>
        protected void SaveTo(string fullName)
        {
            FullName = fullName;
            if (IsWebDocument)
            {
                try
                {
                    using (var client = new WebClient { UseDefaultCredentials = true })
                        client.UploadData(fullName, "PUT", Package());
                }
                catch (WebException ex)
                {
                    throw new COMException("Sorry, we couldn't save " + fullName + ". " + ex.Message, unchecked((int)0x800A1066));
                }
            }
            Saved = true;
        }

        /// <summary>
        /// The file as the stand-in holds it: an Open XML package with the built-in Title and Keywords as its core
        /// properties and the custom XML parts under /customXml (there is no body).
        /// </summary>
        private byte[] Package()
        {
            var stream = new MemoryStream();
            using (var package = System.IO.Packaging.Package.Open(stream, FileMode.Create))
            {
                package.PackageProperties.Title = Convert.ToString(BuiltInProperties["Title"].Value);
                package.PackageProperties.Keywords = Convert.ToString(BuiltInProperties["Keywords"].Value);
                int n = 0;
                foreach (CustomXMLPartClass part in CustomXMLParts)
                {
                    var packagePart = package.CreatePart(new Uri("/customXml/item" + ++n + ".xml", UriKind.Relative), "application/xml");
                    using (var writer = new StreamWriter(packagePart.GetStream()))
                        writer.Write(part.XML);
                }
            }
            return stream.ToArray();
        }

        /// <summary>Checks in (saving the changes as a new or the same version) or, without saving, discards the check-out.</summary>
        protected void CheckInToLibrary(bool saveChanges, object comments, object versionType)
        {
            if (!CanCheckIn())
                throw new COMException("This document is not checked out.", unchecked((int)0x80004005));
            if (saveChanges)
            {
                Saved = true;
                LibraryFile.CheckIn(comments as string, versionType is int type ? type : 0);
            }
            else
            {
                LibraryFile.CheckedOut = false;
            }
        }

        /// <summary>What the stand-in holds of it: the custom properties and the custom XML parts (server properties).</summary>
        protected void RemoveDocumentInformation()
        {
            CustomProperties.Clear();
            CustomXMLParts.Clear();
            Saved = false;
        }

        /// <summary>No lock beyond the check-out is kept here.</summary>
        public void LockServerFile()
        {
        }
    }

    /// <summary>A file in the stand-in SharePoint library: check-out state and version, by address.</summary>
    public sealed class LibraryFile
    {
        private static readonly ConcurrentDictionary<string, LibraryFile> Files =
            new ConcurrentDictionary<string, LibraryFile>(StringComparer.OrdinalIgnoreCase);

        public static LibraryFile Get(string url) => Files.GetOrAdd(url, _ => new LibraryFile());

        public bool CheckedOut { get; set; }

        public int Major { get; private set; } = 1;

        public int Minor { get; private set; }

        public string LastComments { get; private set; }

        /// <summary>versionType as in Office: 0 minor, 1 major, 2 overwrite the current version.</summary>
        public void CheckIn(string comments, int versionType)
        {
            if (versionType == 1)
            {
                Major++;
                Minor = 0;
            }
            else if (versionType == 0)
            {
                Minor++;
            }
            LastComments = comments;
            CheckedOut = false;
        }
    }
}
