/*
 * Reads a per-user option from the registry and exposes UseOriginalFileNameForInsertAttachment as
 * a flag that is true only when the stored value converts to the string "1".
 */
using System;
using Microsoft.Win32;

namespace RallaVik.DMF.CommandExtensions.SendAsPdf
{
    class RegistryUtility
    {
        /// <summary>
        /// Gets a value indicating whether the <c>UseOriginalFileNameForInsertAttachment</c> setting is enabled.
        /// </summary>
        internal static bool UseOriginalFileNameForInsertAttachment
            => RegistryUtility.GetRegistryKeyValue(@"Software\RallaVik\DMF\UserOptions", "UseOriginalFileNameForInsertAttachment") == "1";

        private static string GetRegistryKeyValue(string sSubKey, string sValueName)
        {
            try
            {
                string sOutValue = string.Empty;

                using (RegistryKey rkKey = Registry.CurrentUser.OpenSubKey(sSubKey, false))
                {
                    // A missing key gives a null rkKey, and the null-conditional call then leaves
                    // the result as an empty string.
                    object oValue = rkKey?.GetValue(sValueName);
                    if (oValue != null)
                    {
                        sOutValue = Convert.ToString(oValue);
                    }
                }

                return sOutValue;
            }
            catch (Exception ex)
            {
                // Errors are logged and reported as an empty string, which the flag reads as
                // false.
                Interop.Logging.LogError(ex);
                return string.Empty;
            }
        }
    }
}
