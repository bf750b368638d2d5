using System;
using System.Collections.Generic;
using System.IO;
using Xunit;

namespace DMF.Tests
{
    /// <summary>
    /// VelriZo.exe runs from a folder of its own: without LocalServiceLauncher.exe beside it, the failed service calls
    /// start no launcher (which would wait on a message box).
    /// </summary>
    public class VelriZoTests
    {
        private static string CopyWithoutOtherPrograms()
        {
            string dir = ProgramRunner.NewFolder();
            foreach (string file in Directory.GetFiles(ProgramRunner.OutputFolder))
            {
                string name = Path.GetFileName(file);
                if (name.EndsWith(".dll") || name.StartsWith("VelriZo.exe"))
                    File.Copy(file, Path.Combine(dir, name));
            }
            return Path.Combine(dir, "VelriZo.exe");
        }

        [Theory]
        [InlineData("-openactivex")]        // no SharePoint.OpenDocuments control here
        [InlineData("-readonly")]           // through OpenFileHelper, with no local service
        public void AFileThatCannotBeOpenedEndsWithExitCodeOne(string option)
        {
            var (exitCode, _) = ProgramRunner.Run(CopyWithoutOtherPrograms(), "\"http://nowhere.example/sites/x/Docs/a.docx\" " + option);
            Assert.Equal(1, exitCode);
        }
    }

    /// <summary>VelriZo.exe as 033's FileHelper starts it, beside the real local service and the SharePoint stand-in.</summary>
    [Collection("Local service")]
    public class VelriZoWithTheLocalServiceTests : IDisposable
    {
        private readonly LocalServiceFixture _service;

        public VelriZoWithTheLocalServiceTests(LocalServiceFixture service) => _service = service;

        public void Dispose() => _service.CloseChannels();

        /// <summary>
        /// VelriZo ends by itself once the copy is handed to the shell. Its exit code is not checked: Mono 6.8's shell-execute
        /// of a file that is not executable never runs an opener (Win32Exception "Access denied"), so there VelriZo exits with 1.
        /// </summary>
        [Fact]
        public void AStandInFileIsOpenedReadOnly_FromADownloadedCopy()
        {
            if (Path.DirectorySeparatorChar != '/') return;
            _service.RegisterSharePointStandIn();
            string temp = ProgramRunner.NewFolder();

            var (_, output) = ProgramRunner.Run(Path.Combine(ProgramRunner.OutputFolder, "VelriZo.exe"),
                "\"" + _service.SharePointUrl + "/sites/team/Shared Documents/Plans/Yearly plan.txt\" -readonly", new Dictionary<string, string>
                {
                    ["DMF_LOCALSERVICE_PORT"] = LocalServiceFixture.BasePort.ToString(),
                    ["WINDIR"] = _service.Shell,
                    ["TMPDIR"] = temp,
                });

            var copy = new FileInfo(Assert.Single(Directory.GetFiles(temp, "Yearly plan.txt", SearchOption.AllDirectories)));
            Assert.Equal("Plan for the year.", File.ReadAllText(copy.FullName).Trim());
            Assert.True(copy.IsReadOnly, output);
        }
    }
}
