using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Win32;

namespace RallaVik.Solutions.Provisioning.Domain
{
    /// <summary>
    /// The MIVEREN policies (Software\Policies\RallaVik\MIVEREN, one DWORD per MIVEREN_PolicySettings
    /// name: 1 enabled, 0 disabled). A value under HKEY_CURRENT_USER wins over HKEY_LOCAL_MACHINE;
    /// a missing or other value reads as RegistryKey_NameEntryMissing_or_Invalid. Read once, when built.
    /// </summary>
    public class RegistryPolicySettings
    {
        internal static readonly string[] Names =
        {
            MIVEREN_PolicySettings.AddWebApplication, MIVEREN_PolicySettings.AddSiteCollection, MIVEREN_PolicySettings.AddSite,
            MIVEREN_PolicySettings.AddLibrary, MIVEREN_PolicySettings.AddFromTemplate, MIVEREN_PolicySettings.ExportConfiguration,
            MIVEREN_PolicySettings.NewSiteCollection, MIVEREN_PolicySettings.NewSite, MIVEREN_PolicySettings.NewLibrary,
            MIVEREN_PolicySettings.NewTeam, MIVEREN_PolicySettings.NewChannel
        };

        private readonly Dictionary<string, PolicySettingValue> _values = new Dictionary<string, PolicySettingValue>(StringComparer.OrdinalIgnoreCase);

        public RegistryPolicySettings()
        {
            foreach (string name in Names)
            {
                PolicySettingValue value = Read(Registry.CurrentUser, name);
                _values[name] = value != PolicySettingValue.RegistryKey_NameEntryMissing_or_Invalid ? value : Read(Registry.LocalMachine, name);
            }
        }

        private static PolicySettingValue Read(RegistryKey hive, string name)
        {
            using (RegistryKey key = hive.OpenSubKey(RegistryPaths.Software_Policies_RallaVik_MIVEREN_Root))
            {
                switch (key?.GetValue(name))
                {
                    case int i when i == 1: return PolicySettingValue.Enabled;
                    case int i when i == 0: return PolicySettingValue.Disabled;
                    default: return PolicySettingValue.RegistryKey_NameEntryMissing_or_Invalid;
                }
            }
        }

        public PolicySettingValue GetValue(string name) =>
            _values.TryGetValue(name, out PolicySettingValue value) ? value : PolicySettingValue.RegistryKey_NameEntryMissing_or_Invalid;

        public bool AreAll_Disabled() => _values.Values.All(value => value == PolicySettingValue.Disabled);

        public bool DoAll_HaveValidValues() => _values.Values.All(value => value != PolicySettingValue.RegistryKey_NameEntryMissing_or_Invalid);

        public bool IsEnabled(string name) => GetValue(name) == PolicySettingValue.Enabled;

        public bool HasValue(string name) => GetValue(name) != PolicySettingValue.RegistryKey_NameEntryMissing_or_Invalid;
    }
}
