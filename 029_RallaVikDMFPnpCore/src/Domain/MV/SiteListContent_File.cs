/*
 * Wraps one file found in an unzipped payload directory. The upper-cased name with extension is
 * the case-insensitive key for a Files dictionary.
 */
using System.IO;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    public class SiteListContent_File
    {
        public readonly string NamePlusExtension_HashCode;
        public readonly string NamePlusExtension;
        public readonly FileInfo FileEntry;

        public SiteListContent_File(FileInfo fileEntry)
        {
            FileEntry = fileEntry;
            NamePlusExtension = fileEntry.Name;
            NamePlusExtension_HashCode = NamePlusExtension.ToUpper();
        }
    }
}
