using System.IO;
using Xunit;

namespace DMF.Tests
{
    public class RegisterExtensionTests
    {
        private static string Exe => Path.Combine(ProgramRunner.OutputFolder, "RegisterExtension.exe");

        [Fact]
        public void WithoutFilesItSaysSo()
        {
            Assert.Contains("ERROR : No files specified in commandline", ProgramRunner.Run(Exe, "-u -nofixup").Output);
        }

        [Fact]
        public void MissingFilesAreReported_AndKnownSupportLibrariesSkipped()
        {
            string dir = ProgramRunner.NewFolder();
            string missing = Path.Combine(dir, "Missing.Extension.dll");
            string known = Path.Combine(dir, "LogicNP.EZNamespaceExtensions.dll");

            string output = ProgramRunner.Run(Exe, "\"" + known + "\" \"" + missing + "\"").Output;

            Assert.Contains("Processing file : " + known, output);
            Assert.Equal(1, Occurrences(output, "ERROR : File not found"));
        }

        [Fact]
        public void AnExistingAssemblyIsHandedToRegistration()
        {
            string dir = ProgramRunner.NewFolder();
            string dll = Path.Combine(dir, "Extension.dll");
            File.Copy(Path.Combine(ProgramRunner.OutputFolder, "RallaVik.DMF.Cache.dll"), dll);

            string output = ProgramRunner.Run(Exe, "-u \"" + dll + "\"").Output;

            Assert.DoesNotContain("ERROR", output);
            Assert.Contains("unregister", output);
        }

        private static int Occurrences(string text, string part) => (text.Length - text.Replace(part, "").Length) / part.Length;
    }
}
