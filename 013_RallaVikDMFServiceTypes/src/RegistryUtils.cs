using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace RallaVik.DMF.ServiceTypes
{
    /// <summary>
    /// The user options' store: values under HKCU\Software\RallaVik\DMF\UserOptions, overridden by
    /// the same names under HKCU\Software\Policies\RallaVik\DMF\UserOptions (the roots of
    /// DMFUtilities.RegistryLocations), and the folder for the file-backed options.
    /// </summary>
    internal static class RegistryUtils
    {
        const string UserOptionsKey = @"Software\RallaVik\DMF\UserOptions";
        const string PolicyUserOptionsKey = @"Software\Policies\RallaVik\DMF\UserOptions";

        internal static bool HasUserOptions()
        {
            using (var key = Registry.CurrentUser.OpenSubKey(UserOptionsKey))
                return key != null;
        }

        /// <summary>
        /// The policy value when one is set (a blank policy counts as unset), else the user's value
        /// or null, as stored (a DWORD comes back as int).
        /// </summary>
        internal static object GetSetting(string name, out bool policySet)
        {
            var policy = GetValue(PolicyUserOptionsKey, name);
            policySet = policy != null && !string.IsNullOrEmpty(policy.ToString());
            return policySet ? policy : GetValue(UserOptionsKey, name);
        }

        internal static void SetSetting(string name, object value)
        {
            using (var key = Registry.CurrentUser.CreateSubKey(UserOptionsKey))
                key.SetValue(name, value ?? string.Empty);
        }

        internal static IDictionary<string, object> GetDictionarySettings(string keyName) => GetValues(UserOptionsKey + "\\" + keyName);

        internal static IDictionary<string, object> GetPolicyDictionarySettings(string keyName) => GetValues(PolicyUserOptionsKey + "\\" + keyName);

        /// <summary>
        /// Replaces the whole key, so entries gone from the dictionary are gone from the store too.
        /// </summary>
        internal static void SetDictionarySettings(string keyName, IDictionary<string, object> values)
        {
            var path = UserOptionsKey + "\\" + keyName;
            Registry.CurrentUser.DeleteSubKeyTree(path, false);
            using (var key = Registry.CurrentUser.CreateSubKey(path))
                foreach (var pair in values)
                    key.SetValue(pair.Key, pair.Value ?? string.Empty);
        }

        /// <summary>
        /// %APPDATA%\RallaVik DMF\Store, created when missing.
        /// </summary>
        internal static string GetStoreFolder()
        {
            var folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RallaVik DMF", "Store");
            Directory.CreateDirectory(folder);
            return folder;
        }

        static object GetValue(string keyPath, string name)
        {
            using (var key = Registry.CurrentUser.OpenSubKey(keyPath))
                return key?.GetValue(name);
        }

        /// <summary>
        /// Null when the key is missing, so the option keeps its defaults.
        /// </summary>
        static IDictionary<string, object> GetValues(string keyPath)
        {
            using (var key = Registry.CurrentUser.OpenSubKey(keyPath))
                return key?.GetValueNames().ToDictionary(n => n, n => key.GetValue(n), StringComparer.OrdinalIgnoreCase);
        }
    }
}
