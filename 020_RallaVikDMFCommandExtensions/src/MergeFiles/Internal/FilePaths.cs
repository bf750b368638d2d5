/*
 * Names the temp subfolder that holds downloaded and generated merge files.
 */
using System.IO;

namespace RallaVik.DMF.CommandExtensions.MergeFiles.Internal
{
    internal static class FilePaths
    {
        public static readonly string TempDirectory = Path.Combine(Path.GetTempPath(), "RallaVik.DMF.MergeFiles");
    }
}
