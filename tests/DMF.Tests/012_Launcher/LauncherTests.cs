using System.Collections.Generic;
using System.IO;
using System.Threading;
using Xunit;

namespace DMF.Tests
{
    public class LocalServiceLauncherTests
    {
        [Fact]
        public void StartsTheServiceBesideItThroughTheShell()
        {
            if (Path.DirectorySeparatorChar == '\\') return; // the stand-in shell is a Unix script
            string install = ProgramRunner.NewFolder(), windir = ProgramRunner.NewFolder();
            string launcher = Path.Combine(install, "LocalServiceLauncher.exe");
            File.Copy(Path.Combine(ProgramRunner.OutputFolder, "LocalServiceLauncher.exe"), launcher);
            string service = Path.Combine(install, "RallaVik.DMF.LocalService.exe");
            File.WriteAllText(service, "");
            string received = Path.Combine(windir, "received.txt");
            string explorer = Path.Combine(windir, "explorer.exe");
            File.WriteAllText(explorer, "#!/bin/sh\necho \"$@\" > '" + received + "'\n");
            System.Diagnostics.Process.Start("chmod", "+x \"" + explorer + "\"").WaitForExit();

            var result = ProgramRunner.Run(launcher, "", new Dictionary<string, string> { ["WINDIR"] = windir });

            Assert.Equal(0, result.ExitCode);
            for (int i = 0; i < 100 && !File.Exists(received); i++) Thread.Sleep(100);
            Assert.Equal(service, File.ReadAllText(received).Trim());
        }
    }
}
