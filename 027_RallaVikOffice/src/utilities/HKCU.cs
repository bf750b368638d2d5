/*
 * Deletes the current user's PowerPoint recent-file registry entries whose stored text contains a
 * given url.
 */
using System.Reflection;
using log4net;
using Microsoft.Win32;

namespace rallavik.office.utilities
{
    internal class HKCU
    {
        #region Private Static Fields
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        #endregion //Private Static Fields

        #region Internal Static Methods
        internal static void ppRemoveRecentFilesEntry(string appVersion, string url)
        {
            const string office2010 = @"Software\Microsoft\Office\14.0\PowerPoint\File MRU";
            const string office2007 = @"Software\Microsoft\Office\12.0\PowerPoint\Recent File List";

            // Any version other than "12.0" uses the 14.0 File MRU key, so "15.0" also edits the
            // 14.0 list.
            string key = office2010;
            if (appVersion == "12.0") { key = office2007; }

            // The key is opened writable so that DeleteValue can remove entries. A missing key is
            // logged as a warning and nothing changes.
            using (RegistryKey users = Registry.CurrentUser.OpenSubKey(key, true))
            {
                if (users == null)
                {
                    if (log.IsWarnEnabled) { log.Warn(string.Format("Key '{0}' Not found", key)); }
                    return;
                }

                // search the values (valueNames) against the ReferenceURL
                // delete the value in the registry

                foreach (string valueNames in users.GetValueNames())
                {
                    object oValueName = users.GetValue(valueNames);
                    if (oValueName == null) { continue; }

                    // This is a substring match on the value's text, so every entry containing url
                    // is deleted, including longer paths that start with it.
                    if (oValueName.ToString().Contains(url)) { users.DeleteValue(valueNames); }
                }
            }
        }
        #endregion //Internal Static Methods
    }
}
