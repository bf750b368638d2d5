/*
 * Builds a tree of content to upload into a list. Each node has a name, an optional payload file,
 * and dictionaries of document sets, folders and files, with folders and files keyed by
 * upper-cased name. MergePayloadContent finds this node's payload by its upper-cased file name,
 * walks that payload's destination directory through AddContents to fill in files and sub-folders,
 * then repeats for child document sets and folders. A later directory replaces files of the same
 * name and merges into folders of the same name.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    public abstract class SiteListContentBaseItem
    {
        public virtual string Name_HashCode
        {
            get
            {
                return Name.ToUpper();
            }
        }
        public virtual string Name { get; private set; }

        public virtual string PayloadFileHashCode()
        {
            return PayloadFile.ToUpper();
        }

        public virtual bool HasPayloadFile()
        {
            return !String.IsNullOrWhiteSpace(PayloadFile);
        }

        public virtual string PayloadFile { get; private set; }


        public virtual bool HasSourcePath()
        {
            return !String.IsNullOrWhiteSpace(SourcePath);
        }
        public virtual string SourcePath { get; set; }

        public virtual Dictionary<string, SiteListContentDocumentSet> DocumentSets { get; private set; } = new Dictionary<string, SiteListContentDocumentSet>();
        public virtual Dictionary<string, SiteListContentFolder> Folders { get; private set; } = new Dictionary<string, SiteListContentFolder>();

        public virtual Dictionary<string, SiteListContentFile> Files { get; private set; } = new Dictionary<string, SiteListContentFile>();

        protected SiteListContentBaseItem(string name, string payloadFile)
        {
            this.Name = name;
            PayloadFile = payloadFile;
        }

        /// <summary>
        /// Throws ArgumentException when this node names a payload the dictionary lacks. A node
        /// with no payload file only passes the call on to its children.
        /// </summary>
        public virtual void MergePayloadContent(Dictionary<string, Payload> payloadsHash)
        {
            if (HasPayloadFile())
            {
                if (!payloadsHash.ContainsKey(PayloadFileHashCode()))
                {
                    throw new ArgumentException("Payload '" + PayloadFile + "' is missing from the payloadsHash.");
                }
                DirectoryInfo payloadDestDirectory = payloadsHash[PayloadFileHashCode()].GetDestinationDirectory();
                AddContents(payloadDestDirectory, payloadsHash);
            }

            // note that each folder and documentset will add it's children
            foreach (var item in DocumentSets.Values)
            {
                item.MergePayloadContent(payloadsHash);
            }
            foreach (var item in Folders.Values)
            {
                item.MergePayloadContent(payloadsHash);
            }
        }

        public virtual void AddContents(DirectoryInfo directoryEntry, Dictionary<string, Payload> payloads_Hash)
        {

            foreach (FileInfo fileInfoEntry in directoryEntry.GetFiles())
            {
                SiteListContentFile fileEntry = new SiteListContentFile(fileInfoEntry);
                // Remove followed by Add makes the last file seen win: "a.txt" after "A.TXT"
                // shares the key "A.TXT" and replaces the earlier entry.
                if (Files.ContainsKey(fileEntry.NamePlusExtension_HashCode))
                {
                    Files.Remove(fileEntry.NamePlusExtension_HashCode);
                }
                Files.Add(fileEntry.NamePlusExtension_HashCode, fileEntry);
            }

            foreach (DirectoryInfo childDirectoryEntry in directoryEntry.GetDirectories())
            {
                // Folders found on disk carry no payload file of their own, so MergePayloadContent
                // on them only recurses further.
                SiteListContentFolder folder = new SiteListContentFolder(childDirectoryEntry.Name, null);
                if (Folders.ContainsKey(folder.Name_HashCode))
                {
                    // An existing folder with the same key keeps its entries and gains this
                    // directory's contents as well.
                    Folders[folder.Name_HashCode].AddContents(childDirectoryEntry, payloads_Hash);
                }
                else
                {
                    Folders.Add(folder.Name_HashCode, folder);
                    folder.AddContents(childDirectoryEntry, payloads_Hash);
                }


            }

        }
    }
}
