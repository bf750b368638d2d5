/*
 * Wraps one file found on disk, keeping its name with extension and an upper-cased copy used as
 * the dictionary key.
 */
using System.IO;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    public class SiteListContentFile
    {
        public readonly string NamePlusExtension_HashCode;
        public readonly string NamePlusExtension;

        public readonly FileInfo FileEntry;
        public SiteListContentFile(FileInfo fileEntry)
        {
            FileEntry = fileEntry;
            this.NamePlusExtension = fileEntry.Name;
            this.NamePlusExtension_HashCode = NamePlusExtension.ToUpper();
        }
    }
}
