/*
 * Holds a file's checked-out flag together with its major and minor version numbers.
 */
namespace RallaVik.DMF.CommandExtensions.Models
{
    internal class FileVersionInfo
    {
        internal bool IsCheckedOut { get; set; }
        internal int MajorVersion { get; set; }
        internal int MinorVersion { get; set; }
    }
}
