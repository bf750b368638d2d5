using System;
using System.Collections.Generic;
using System.IO;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    /// <summary>
    /// Base node of a content tree. Document sets, folders and files are keyed by upper-cased name,
    /// so entries that differ only in case collide.
    /// </summary>
    public abstract class SiteListContent_BaseItem
    {
        public virtual string Name_HashCode
        {
            get { return Name.ToUpper(); }
        }

        public virtual string Name { get; private set; }


        /// <summary>
        /// Call this only after Has_PayloadFile returns true; it throws on a null payload file.
        /// </summary>
        public virtual string PayloadFile_HashCode()
        {
            return PayloadFile.ToUpper();
        }

        public virtual bool Has_PayloadFile()
        {
            return string.IsNullOrWhiteSpace(PayloadFile) == false;
        }

        public virtual string PayloadFile { get; private set; }


        public virtual bool Has_SourcePath()
        {
            return string.IsNullOrWhiteSpace(SourcePath) == false;
        }

        public virtual string SourcePath { get; set; }

        public virtual Dictionary<string, SiteListContent_DocumentSet> DocumentSets { get; private set; } =
            new Dictionary<string, SiteListContent_DocumentSet>();

        public virtual Dictionary<string, SiteListContent_Folder> Folders { get; private set; } =
            new Dictionary<string, SiteListContent_Folder>();

        public virtual Dictionary<string, SiteListContent_File> Files { get; private set; } =
            new Dictionary<string, SiteListContent_File>();

        public SiteListContent_BaseItem(string name, string payloadFile)
        {
            Name = name;
            PayloadFile = payloadFile;
        }

        /// <summary>
        /// Unzipped payload content is added first, and then child document sets and folders are
        /// merged. Folders created by Add_Contents carry no payload, so their visit here only
        /// recurses further.
        /// </summary>
        public virtual void Merge_Payload_Content(Dictionary<string, Payload> payloads_Hash)//Note: This method is RECURSIVE
        {
            //
            // Merge payload content with item definition    
            // 
            if (Has_PayloadFile())
            {
                // Every payload a node references must already have been unzipped and registered
                // under its upper-cased file name.
                if (payloads_Hash.ContainsKey(PayloadFile_HashCode()) == false)
                {
                    throw new ApplicationException("Payload '" + PayloadFile +
                                                   "' is missing from the payloads_Hash.");
                }

                DirectoryInfo directoryEntry = payloads_Hash[PayloadFile_HashCode()].Get_DestinationDirectory();

                Add_Contents(directoryEntry, payloads_Hash);
            }

            foreach (var documentSet in DocumentSets.Values)
            {
                documentSet.Merge_Payload_Content(payloads_Hash);
            }

            foreach (var folder in Folders.Values)
            {
                //so basically the current object is the "parent" or the "source" site list contents i know also it is recursive
                folder.Merge_Payload_Content(payloads_Hash);
            }
        }

        public virtual void Add_Contents(DirectoryInfo directoryEntry, Dictionary<string, Payload> payloads_Hash)//Note: This method is RECURSIVE
        {
            // append the files within the directory
            foreach (FileInfo fileEntry in directoryEntry.GetFiles())
            {
                SiteListContent_File siteListContent_File = new SiteListContent_File(fileEntry);

                // A file from the payload replaces any existing entry with the same name, ignoring
                // case.
                if (Files.ContainsKey(siteListContent_File.NamePlusExtension_HashCode))
                {
                    Files.Remove(siteListContent_File.NamePlusExtension_HashCode);
                }
                Files.Add(siteListContent_File.NamePlusExtension_HashCode, siteListContent_File);
            }

            // append the folders within the directory taking account 
            // if the folder is already there
            foreach (DirectoryInfo folder in directoryEntry.GetDirectories())
            {

                SiteListContent_Folder siteListContent_Folder =
                    new SiteListContent_Folder(folder.Name, null);

                // A folder that already exists is merged into rather than replaced, so configured
                // folders keep their settings and gain the unzipped files.
                if (Folders.ContainsKey(siteListContent_Folder.Name_HashCode))
                { 
            
                    //recursively add the contents of the subfolder i.e. go down another level so basically the more complicated the directory gets the more subfolders it has and so the more recursive calls we make
                    Folders[siteListContent_Folder.Name_HashCode].Add_Contents(folder, payloads_Hash);
                }
                else
                {
                    Folders.Add(siteListContent_Folder.Name_HashCode, siteListContent_Folder);
                    //recursively add the contents of the subfolder i.e. go down another level so basically the more complicated the directory gets the more subfolders it has and so the more recursive calls we make
                    siteListContent_Folder.Add_Contents(folder, payloads_Hash);
                }
            }
        }

    }
}
