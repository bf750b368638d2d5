using Microsoft.Win32;
using RallaVik.Solutions.Provisioning.Domain;
using Xunit;

namespace DMF.Tests.Provisioning
{
    /// <summary>
    /// The MIVEREN policy key under HKEY_CURRENT_USER (Mono keeps it in the user's registry folder).
    /// </summary>
    public class RegistryPolicySettingsTests
    {
        private static readonly string[] Names =
        {
            "AddWebApplication", "AddSiteCollection", "AddSite", "AddLibrary", "AddFromTemplate", "ExportConfiguration",
            "NewSiteCollection", "NewSite", "NewLibrary", "NewTeam", "NewChannel"
        };

        [Fact]
        public void ReadsEachPolicy_AndKnowsWhenAllAreSetOrAllDisabled()
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(RegistryPaths.Software_Policies_RallaVik_MIVEREN_Root))
                {
                    key.SetValue("AddSite", 1, RegistryValueKind.DWord);
                    key.SetValue("NewTeam", 0, RegistryValueKind.DWord);
                    key.SetValue("NewSite", "yes");
                }

                var some = new RegistryPolicySettings();
                Assert.Equal((true, true, false, true, false, false), (some.IsEnabled("AddSite"), some.HasValue("NewTeam"), some.IsEnabled("NewTeam"), some.HasValue("AddSite"), some.HasValue("NewSite"), some.HasValue("AddLibrary")));
                Assert.False(some.DoAll_HaveValidValues());
                Assert.False(some.AreAll_Disabled());

                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(RegistryPaths.Software_Policies_RallaVik_MIVEREN_Root))
                {
                    foreach (string name in Names)
                        key.SetValue(name, 0, RegistryValueKind.DWord);
                }

                var all = new RegistryPolicySettings();
                Assert.True(all.DoAll_HaveValidValues());
                Assert.True(all.AreAll_Disabled());
            }
            finally
            {
                Registry.CurrentUser.DeleteSubKeyTree(RegistryPaths.Software_Policies_RallaVik_MIVEREN_Root, false);
            }
        }
    }
}
