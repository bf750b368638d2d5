using System;
using System.IO;
using System.Reflection;

namespace RallaVik.DMF.Interop.Internal
{
    /// <summary>
    /// Lets a host that loaded this assembly from elsewhere (Office, a COM client) find the DMF assemblies beside it.
    /// </summary>
    internal static class AssemblyResolveHelper
    {
        internal static Assembly Resolve(object sender, ResolveEventArgs args)
        {
            try
            {
                var name = new AssemblyName(args.Name);

                // Satellite assemblies are not separate files here: the neutral resources serve.
                if (name.Name.EndsWith(".resources", StringComparison.OrdinalIgnoreCase) && !string.IsNullOrEmpty(name.CultureInfo?.Name))
                    return null;

                string path = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) ?? string.Empty, name.Name + ".dll");
                return File.Exists(path) ? Assembly.LoadFrom(path) : null;
            }
            catch (Exception)
            {
                // A name that does not parse or a file that does not load: the load fails as it would without this helper.
                return null;
            }
        }
    }
}
