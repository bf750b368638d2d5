using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace DMF.Tests
{
    /// <summary>Runs a program of the build as its own process (under Mono off Windows) and returns what it printed.</summary>
    internal static class ProgramRunner
    {
        public static string OutputFolder =>
            Path.GetDirectoryName(new Uri(typeof(ProgramRunner).Assembly.CodeBase).LocalPath);

        public static string NewFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), "dmf-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Starts a process named RallaVik.DMF.LocalService (a copy of sh that ends with the tests), so that clients that look
        /// for the service by its process name find one and start no launcher.
        /// </summary>
        public static Process StartLocalServiceNamesake()
        {
            string file = Path.Combine(NewFolder(), "RallaVik.DMF.LocalService");
            File.Copy("/bin/sh", file);
            Process.Start("chmod", "+x \"" + file + "\"").WaitForExit();
            return Process.Start(new ProcessStartInfo(file, "-c 'while kill -0 " + Process.GetCurrentProcess().Id + " 2>/dev/null; do sleep 1; done'")
                { UseShellExecute = false });
        }

        public static (int ExitCode, string Output) Run(string exe, string arguments, IDictionary<string, string> environment = null)
        {
            bool mono = Type.GetType("Mono.Runtime") != null;
            var info = new ProcessStartInfo(mono ? "mono" : exe, mono ? "\"" + exe + "\" " + arguments : arguments)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                CreateNoWindow = true,
            };
            if (environment != null)
                foreach (var pair in environment) info.EnvironmentVariables[pair.Key] = pair.Value;
            using (var process = Process.Start(info))
            {
                string output = process.StandardOutput.ReadToEnd() + process.StandardError.ReadToEnd();
                if (!process.WaitForExit(60000)) { process.Kill(); throw new TimeoutException(exe); }
                return (process.ExitCode, output);
            }
        }
    }
}
