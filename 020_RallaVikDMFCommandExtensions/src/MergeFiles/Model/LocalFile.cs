/*
 * Serializable record of a downloaded file, holding its display name and local path.
 */
using System;

namespace RallaVik.DMF.CommandExtensions.MergeFiles.Model
{
    [Serializable]
    public class LocalFile
    {
        public string Name { get; set; }
        public string FilePath { get; set; }
    }
}
