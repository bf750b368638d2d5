/*
 * Static pass-throughs to SPLocation for parsing paths and checking URLs; LocationFromPath returns
 * the SPLocation result typed as ISPLocation.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.WPFExtensions;
using System;

namespace RallaVik.DMF.Interop.Utilities
{
    public static class DMFLocationUtility
    {
        public static ISPLocation LocationFromPath(string path, bool isFilePath)
        {
            return SPLocation.FromPath(path, isFilePath);
        }

        public static bool IsValidFileUrl(string url)
        {
            return SPLocation.IsValidFileUrl(url);
        }

        public static bool IsUrl(string path, out Uri pathUri)
        {
            return SPLocation.IsUrl(path, out pathUri);
        }
    }
}
