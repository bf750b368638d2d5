using System;


namespace rallavik.office.utilities
{
    /// <summary>
    /// Provides methods for validating server versions.
    /// </summary>
    public class Version
    {
        /// <summary>
        /// Returns true if the current server version is equal to or greater than the required version.
        /// </summary>
        /// <param name="currentServerVersion">The current server version, e.g. "1.0.3.11".</param>
        /// <param name="requiredServerVersion">The required server version in the format "{major}.{minor}.{build}", e.g. "1.0.3.11".</param>
        /// <returns>True if identified version of server is equal to or greater than the required version.</returns>
        public static bool IsValidVersion(string currentServerVersion, string requiredServerVersion)
        {
            string[] requiredVersion = requiredServerVersion.Split('.');
            int requiredMajor = System.Convert.ToInt32(requiredVersion[0]);
            int requiredMinor = System.Convert.ToInt32(requiredVersion[1]);
            int requiredBuild = System.Convert.ToInt32(requiredVersion[2]);

            return IsValidVersion(currentServerVersion, requiredMajor, requiredMinor, requiredBuild);
        }


        /// <summary>
        /// Returns true if the current server version is equal to or greater than the required version.
        /// </summary>
        /// <param name="currentServerVersion">The current server version, e.g. "1.0.3.11".</param>
        /// <param name="requiredMajor">The required major version number.</param>
        /// <param name="requiredMinor">The required minor version number.</param>
        /// <param name="requiredBuild">The required build number.</param>
        /// <returns>True if identified version of server is equal to or greater than the required version.</returns>
        public static bool IsValidVersion(string currentServerVersion, int requiredMajor, int requiredMinor, int requiredBuild)
        {
            // Same parsing rules as the required version. A null string throws
            // NullReferenceException.
            string[] currentVersion = currentServerVersion.Split('.');
            int currentMajor = System.Convert.ToInt32(currentVersion[0]);
            int currentMinor = System.Convert.ToInt32(currentVersion[1]);
            int currentBuild = System.Convert.ToInt32(currentVersion[2]);

            return IsValidVersion(currentMajor, currentMinor, currentBuild, requiredMajor, requiredMinor, requiredBuild);
        }


        /// <summary>
        /// Returns true if the current server version is equal to or greater than the required version.
        /// </summary>
        /// <param name="currentMajor">The major version number of the identified server.</param>
        /// <param name="currentMinor">The minor version number of the identified server.</param>
        /// <param name="currentBuild">The build version number of the identified server.</param>
        /// <param name="requiredMajor">The required major version number.</param>
        /// <param name="requiredMinor">The required minor version number.</param>
        /// <param name="requiredBuild">The required build number.</param>
        /// <returns>True if identified version of server is equal to or greater than the required version.</returns>
        public static bool IsValidVersion(int currentMajor, int currentMinor, int currentBuild, int requiredMajor, int requiredMinor, int requiredBuild)
        {
            // Check major version
            if (currentMajor < requiredMajor)
                return false;
            else if (currentMajor == requiredMajor)
            {
                // Check minor version.
                if (currentMinor < requiredMinor)
                    return false;
                else if (currentMinor == requiredMinor)
                {
                    // Check build version.
                    if (currentBuild < requiredBuild)
                        return false;
                }
            }

            // Reached when the current version is higher at some part or equal in all three, so
            // equal versions count as valid.
            return true;
        }
    }
}
