namespace RallaVik.DMF.FirstRun
{
    using System;
    using Microsoft.Win32;


    /// <summary>
    /// Registry-backed settings. Reads prefer the policy key and writes go only to the user key, so
    /// a policy value keeps overriding the user's choice.
    /// </summary>
    internal static class UserOptions
    {
        /// <summary>
        /// Key within user profile to store user (as opose to policy) settings 
        /// </summary>
        const string UserOptionsKey = @"HKEY_CURRENT_USER\Software\RallaVik\DMF\UserOptions";

        /// <summary>
        /// Registry key within user profile to store policy (as opose to user) settings,
        /// writing to this key requires administrator privileges
        /// </summary>
        const string PolicyOptionsKey = @"HKEY_CURRENT_USER\Software\Policies\Rallavik\DMF\UserOptions";

        private static bool HasValue(string valueName)
        {
            object value = GetValue<object>(valueName);
            return value != null;
        }

        private static T GetValue<T>(string valueName)
        {
            // The user key is read only when the policy read returns null.
            object value = Registry.GetValue(PolicyOptionsKey, valueName, null);
            if (value == null)
            {
                // Check the user options path
                value = Registry.GetValue(UserOptionsKey, valueName, default(T));
            }
            if (value != null)
            {
                // This is an unboxing cast, so the stored registry kind must match T, for example
                // a DWORD value for int.
                return (T)value;
            }
            return default(T);
        }

        private static void SetValue(string valueName, object value)
        {
            Registry.SetValue(UserOptionsKey, valueName, value);
        }

        #region Properties

        /// <summary>
        /// Gets or sets whether the user has elected to send telemetry data about the DMF.
        /// </summary>
        internal static bool SendTelemetry
        {
            // Stored as a DWORD: 1 reads as true, and 0 or a missing value reads as false.
            get { return Convert.ToBoolean(GetValue<int>("SendTelemetry")); }
            set { SetValue("SendTelemetry", Convert.ToInt32(value)); }
        }

        /// <summary>
        /// Gets or sets whether the first-run wizard has run for the user.
        /// </summary>
        internal static bool FirstRunComplete
        {
            get { return Convert.ToBoolean(GetValue<int>("FirstRunComplete")); }
            set { SetValue("FirstRunComplete", Convert.ToInt32(value)); }
        }

        #endregion
    }
}
