using System;
using System.Linq;

namespace RallaVik.DMF.PnpCore.Helpers
{
    /// <summary>
    /// Tells which host has loaded the engine: the DMF client (whose plug-in host assembly is
    /// present) or the migrator product; any other host is the standalone / API caller.
    /// </summary>
    internal static class AssemblyHelper
    {
        private const string DmfHostAssemblyName = "RallaVik.DMF.WPFExtensions";
        private const string MigratorAssemblyNamePrefix = "RallaVik.Solutions.Migrat";

        internal static bool CurrentAppDomainContainsDmfAssembly()
        {
            return AppDomain.CurrentDomain.GetAssemblies().Any(a => string.Equals(a.GetName().Name, DmfHostAssemblyName, StringComparison.OrdinalIgnoreCase));
        }

        internal static bool CurrentAppDomainContainsMigratorAssembly()
        {
            return AppDomain.CurrentDomain.GetAssemblies().Any(a => a.GetName().Name.StartsWith(MigratorAssemblyNamePrefix, StringComparison.OrdinalIgnoreCase));
        }
    }
}
