using System;
using System.IO;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    internal static class CommonFilePaths
    {
        internal static string AppDataPath => Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);

        /// <summary>
        /// Gives &lt;roaming AppData&gt;\RallaVik DMF\Store; it is recomputed on every access and
        /// the directory is never created here.
        /// </summary>
        internal static string RallaVikStorePath => String.Join($"{Path.DirectorySeparatorChar}", AppDataPath, "RallaVik DMF", "Store");

        internal static string RallaVikExtensionsPath => $"{RallaVikStorePath}{Path.DirectorySeparatorChar}Extensions";

    }
}
