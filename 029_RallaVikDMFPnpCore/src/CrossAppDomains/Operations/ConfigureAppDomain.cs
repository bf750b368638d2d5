/*
 * Runs inside a created AppDomain and, once Hookup_AssemblyResolver is called, resolves assemblies
 * that domain cannot find by probing a list of directories in order.
 */
using System;
using System.IO;
using System.Reflection;

namespace RallaVik.DMF.PnpCore.CrossAppDomains.Operations
{

    /// <summary>
    /// Encapsulates the action of configuring remote app domain.
    /// </summary>
    public class ConfigureAppDomain : MarshalByRefObject
    {
        private readonly string[] _directories;

        /// <summary>
        /// A null lease makes the remote proxy never expire between calls from the host domain.
        /// </summary>
        public override object InitializeLifetimeService()
        {
            // ReSharper disable once AssignNullToNotNullAttribute
            return null;
        }

        public ConfigureAppDomain(string[] directories)
        {
            this._directories = directories;
        }

        /// <summary>
        /// Hooks up the assembly resolver.
        /// </summary>
        public void Hookup_AssemblyResolver()
        {
            AppDomain.CurrentDomain.AssemblyResolve += this.CurrentDomain_AssemblyResolve;
        }

        /// <summary>
        /// Unhooks the assembly resolver.
        /// </summary>
        public void Unhook_AssemblyResolver()
        {
            AppDomain.CurrentDomain.AssemblyResolve -= this.CurrentDomain_AssemblyResolve;
        }

        // ReSharper disable once UnusedMember.Local
        protected Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            // Only the simple name is used, so version, culture and key are ignored when matching
            // a file.
            AssemblyName assemblyName = new AssemblyName(args.Name);

            // The first directory holding '<name>.dll' wins, blank entries are skipped, and null
            // is returned when none matches.
            foreach (string d in _directories)
            {
                if (!string.IsNullOrWhiteSpace(d))
                {
                    string path = Path.Combine(d, $"{assemblyName.Name}.dll");

                    if (File.Exists(path))
                    {
                        return Assembly.LoadFrom(path);
                    }
                }
            }

            return null;
        }
    }
}
