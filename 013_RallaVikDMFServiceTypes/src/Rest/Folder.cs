/*
 * Folder and file shapes for REST responses; Folders and FileVersions are Results collections
 * bound through ResultsConverter. FolderProperties exposes raw property-bag entries under their
 * encoded names and derives counts and the list id from them.
 */
using Newtonsoft.Json;
using System;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    public class EffectiveBasePermissions : RestObject
    {
        public uint High { get; set; }
        public uint Low { get; set; }
    }

    public class File
    {
        public int CheckOutType { get; set; }
        public bool Exists { get; set; }
        public string Name { get; set; }
        public string UniqueId { get; set; }
        public string UIVersionLabel { get; set; }
        /// <summary>
        /// Starts empty, so Versions is non-null on a new File.
        /// </summary>
        public FileVersions Versions { get; set; } = new FileVersions();
    }

    [JsonConverter(typeof(ResultsConverter<FileVersions, FileVersion>))]
    public class FileVersions : Results<FileVersion>
    {
    }

    public class FileVersion : RestObject
    {
        public string VersionLabel { get; set; }
    }

    [JsonConverter(typeof(ResultsConverter<Folders, Folder>))]
    public class Folders : Results<Folder>
    {
    }

    public class Folder : RestObject
    {
        public bool Exists { get; set; }
        public string Name { get; set; }
        public FolderProperties Properties { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string TimeCreated { get; set; }
        public string TimeLastModified { get; set; }
        public Guid UniqueId { get; set; }
        public ListItemRootObject ListItemAllFields { get; set; }
        public ContentTypeOrder ContentTypeOrder { get; set; }
        /// <summary>
        /// Stays -1 when the payload gives no count, which keeps it apart from a real zero.
        /// </summary>
        public int ItemCount { get; set; } = -1;
    }

    public class FolderProperties : RestObject
    {
        public ContentTypeOrder ContentTypeOrder { get; set; }
        /// <summary>
        /// Both counts read the raw vti entries: SubfoldersCount stays -1 when its entry never
        /// arrives, while TotalItemCount defaults to 0.
        /// </summary>
        public int SubfoldersCount => vti_x005f_foldersubfolderitemcount;
        public int vti_x005f_folderitemcount { get; set; }
        public int TotalItemCount => vti_x005f_folderitemcount;
        public Guid ListId
        {
            get
            {
                // Strips braces before parsing, e.g. {ABC...} becomes ABC...; blank text gives
                // Guid.Empty, and non-GUID text throws FormatException from the Guid constructor.
                return string.IsNullOrWhiteSpace(vti_x005f_listname) ? Guid.Empty : new Guid(vti_x005f_listname.Replace("{", "").Replace("}", ""));
            }
        }
        public string client_x005f_MOSS_x005f_MetadataNavigationSettings { get; set; }
        public int vti_x005f_foldersubfolderitemcount { get; set; } = -1;
        public string vti_x005f_listname { get; set; } = string.Empty;
	}
}
