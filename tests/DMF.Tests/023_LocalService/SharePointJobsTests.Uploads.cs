using System;
using System.IO;
using System.Linq;
using System.Xml;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using Xunit;

namespace DMF.Tests
{
    /// <summary>The uploads of 018's ListFileUploader as Send To (009) and a drop on the explorer start them, to the stand-in farm.</summary>
    public partial class SharePointJobsTests
    {
        private string[] FileNames(string folder) =>
            _service.Channel<IListsService>("PipeListServiceProxy").GetListItems(Url(folder), "Documents", "", null, null, "",
                    Xml($"<QueryOptions><Folder>{folder.TrimStart('/')}</Folder></QueryOptions>"), "")
                .SelectNodes("//*[local-name()='row']").Cast<XmlElement>().Select(r => r.GetAttribute("ows_FileLeafRef").Split('#').Last()).ToArray();

        /// <summary>
        /// Send To (009) of a folder with a sub-folder: both levels are created in the library and each file is sent into its
        /// folder (the local service's upload job writes files through CSOM, which the stand-in farm does not serve yet).
        /// </summary>
        [Fact]
        public void AFolderSentToALibraryLandsWithItsSubFolder()
        {
            if (!Unix) return;
            string minutes = Path.Combine(ProgramRunner.NewFolder(), "Minutes");
            Directory.CreateDirectory(Path.Combine(minutes, "2024"));
            File.WriteAllText(Path.Combine(minutes, "Board.txt"), "Board minutes");
            File.WriteAllText(Path.Combine(minutes, "2024", "March.txt"), "March minutes");

            var result = UploaderDomain.Run(u => u.SendTo(Url("/sites/team/Shared Documents"), "Documents", Url("/sites/team"), new[] { minutes }));

            Assert.Equal("True", result[0]);
            Assert.Equal(new[] { Url("/sites/team/Shared Documents/Minutes/Board.txt"), Url("/sites/team/Shared Documents/Minutes/2024/March.txt") }, result.Skip(1));
            Assert.Contains("Minutes", FileNames("/sites/team/Shared Documents"));
            Assert.Contains("2024", FileNames("/sites/team/Shared Documents/Minutes"));
        }

        /// <summary>
        /// A drop of two files into a folder that holds one of them: that one is found as a duplicate and put to the user
        /// (FileDuplicatePrompt, a WPF window, which stops the upload here) before any file is sent.
        /// </summary>
        [Fact]
        public void ADropFindsTheFileThatExistsBeforeAnyUpload()
        {
            if (!Unix) return;
            string dir = ProgramRunner.NewFolder(), existing = Path.Combine(dir, "Yearly plan.txt"), fresh = Path.Combine(dir, "Weekly plan.txt");
            File.WriteAllText(existing, "Second plan");
            File.WriteAllText(fresh, "Weekly plan");

            var result = UploaderDomain.Run(u => u.Drop(Url("/sites/team/Shared Documents/Plans"), "Documents", Url("/sites/team"), new[] { existing, fresh }));

            Assert.Equal(new[] { "True", "False" }, result.Take(2));
            Assert.Contains("FileDuplicatePrompt", result[2]);
            Assert.DoesNotContain("Weekly plan.txt", FileNames("/sites/team/Shared Documents/Plans"));
        }
    }

    /// <summary>
    /// 018's uploader run as the programs run it, in an application domain of its own whose local-service clients reach the
    /// fixture's service (LocalServiceChannel takes its ports from DMF_LOCALSERVICE_PORT when it loads there; the service runs
    /// as "mono", so a process of its name runs meanwhile and the clients start no launcher). The user's options ask about
    /// duplicates and confirm no good save in a window.
    /// </summary>
    public sealed class UploaderDomain : MarshalByRefObject
    {
        public static string[] Run(Func<UploaderDomain, string[]> call)
        {
            string port = Environment.GetEnvironmentVariable("DMF_LOCALSERVICE_PORT");
            Environment.SetEnvironmentVariable("DMF_LOCALSERVICE_PORT", LocalServiceFixture.BasePort.ToString());
            var namesake = ProgramRunner.StartLocalServiceNamesake();
            var domain = AppDomain.CreateDomain("uploader", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                return call((UploaderDomain)domain.CreateInstanceAndUnwrap(typeof(UploaderDomain).Assembly.FullName, typeof(UploaderDomain).FullName));
            }
            finally
            {
                Environment.SetEnvironmentVariable("DMF_LOCALSERVICE_PORT", port);
                namesake.Kill();
                namesake.WaitForExit();
            }
        }

        private static RallaVik.DMF.FileOperations.ListFileUploader Uploader(string listUrl, string listName, string site)
        {
            var options = new UserOptions(ProgramRunner.NewFolder());
            options.DontPromptToOverwriteDuplicates.Value = false;
            options.InformOfGoodSave.Value = false;
            DMFUtilities.DMFSettings.Current = options;
            var uploader = new RallaVik.DMF.FileOperations.ListFileUploader(listUrl, listName, site);
            uploader.InitializeAsync().GetAwaiter().GetResult();
            return uploader;
        }

        /// <summary>
        /// As SharePointUpload.exe (009) uploads what Send To passes it (the outcome is not confirmed in a window here): whether
        /// folders were created, then where each file is sent.
        /// </summary>
        public string[] SendTo(string listUrl, string listName, string site, string[] paths)
        {
            using (var uploader = Uploader(listUrl, listName, site))
            {
                uploader.DeleteLocalFilesOnComplete();
                uploader.DelayConfirm = true;
                uploader.UploadFilesAndFoldersAsync(paths).GetAwaiter().GetResult();
                return new[] { uploader.NewFoldersCreated.ToString() }.Concat(uploader.UploadFileInfos.Select(i => i.destinationFilePath)).ToArray();
            }
        }

        /// <summary>As a drop of files on the explorer's file list: each file's FileExists, then the error that stopped the upload.</summary>
        public string[] Drop(string listUrl, string listName, string site, string[] paths)
        {
            using (var uploader = Uploader(listUrl, listName, site))
            {
                string error = "";
                try
                {
                    uploader.UploadFilesAndFoldersAsync(paths).GetAwaiter().GetResult();
                }
                catch (Exception e)
                {
                    error = e.ToString();
                }
                return uploader.UploadFileInfos.Select(i => i.FileExists.ToString()).Concat(new[] { error }).ToArray();
            }
        }
    }
}
