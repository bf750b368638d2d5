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
}
