using System;
using System.IO;
using Microsoft.Win32;
using RallaVik.DMF.ServiceTypes;
using Xunit;

namespace DMF.Tests.ServiceTypes
{
    public class UserOptionsTests
    {
        const string UserKey = @"Software\RallaVik\DMF\UserOptions";
        const string PolicyKey = @"Software\Policies\RallaVik\DMF\UserOptions";

        [Fact]
        public void PolicyFileAndPolicyKeyOverrideTheUsersValues_AndAreNeverSavedAsThem()
        {
            var store = ProgramRunner.NewFolder();
            Directory.CreateDirectory(Path.Combine(store, "Config"));
            File.WriteAllText(Path.Combine(store, "Config", "userOptions.json.config"), "{\"FileListReturnRows\": 100}");
            try
            {
                using (var user = Registry.CurrentUser.CreateSubKey(UserKey))
                {
                    user.SetValue("FileListReturnRows", "70");
                    user.SetValue("PreviewPaneMode", 1);
                    user.SetValue("DialogLastMode", "Search");
                }
                using (var policy = Registry.CurrentUser.CreateSubKey(PolicyKey))
                    policy.SetValue("PreviewPaneMode", 0);

                var options = new UserOptions(store);

                Assert.Equal(100, options.FileListReturnRows.Value);
                Assert.True(options.FileListReturnRows.Policy);
                Assert.False(options.PreviewPaneMode.Value);
                Assert.True(options.PreviewPaneMode.Policy);
                Assert.Equal("Search", options.DialogLastMode.Value);
                Assert.False(options.DialogLastMode.Policy);

                options.DialogLastMode.Value = "Browse";
                options.Update();

                using (var user = Registry.CurrentUser.OpenSubKey(UserKey))
                {
                    Assert.Equal("70", user.GetValue("FileListReturnRows"));
                    Assert.Equal(1, user.GetValue("PreviewPaneMode"));
                    Assert.Equal("Browse", user.GetValue("DialogLastMode"));
                }
            }
            finally
            {
                Registry.CurrentUser.DeleteSubKeyTree(UserKey, false);
                Registry.CurrentUser.DeleteSubKeyTree(PolicyKey, false);
                Directory.Delete(store, true);
            }
        }
    }
}
