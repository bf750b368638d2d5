using System;
using System.Reflection;
using System.Xml.Serialization;
using System.IO;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Resolves assembly loads the runtime could not satisfy by looking in the folder that holds
    /// this assembly, so helper libraries shipped beside the add-in are found.
    /// </summary>
    internal static class AssemblyResolveHelper
    {
        internal static Assembly Resolve(object sender, ResolveEventArgs args)
        {
            try
            {
                AssemblyName asmname;

                try
                {
                    // A display name that AssemblyName cannot parse falls through to the catch,
                    // which retries with only the text after the last forward slash.
                    asmname = new AssemblyName(args.Name);
                }
                catch (Exception)
                {
                    asmname = new AssemblyName(
                        args.Name.Substring(args.Name.LastIndexOf(@"/", StringComparison.Ordinal) + 1)
                        );
                }
                //DMF: ignore any attempt to load a satellite assembly - all satellite assemblies are contained within the same bootstrapper and do not exist as
                //separate files in the Addin folder
                if (asmname.Name.EndsWith(".resources", StringComparison.OrdinalIgnoreCase) && asmname.CultureInfo != null
                    && !string.IsNullOrEmpty(asmname.CultureInfo.Name))
                {
                    // Returning null for culture-specific resource requests lets the runtime fall
                    // back to the neutral resources instead of failing on a missing file.
                    return null;
                }

                // Handle known mappings where the name doesn't match the DLL name
                if (asmname.Name == "RallaVik.DMF.WPFExtensions.Models" || asmname.Name == "RallaVik.DMF.WPFExtensions.Search")
                {
                    // These two names have no DLL of their own, so they are redirected to the
                    // single file that holds them.
                    asmname = new AssemblyName("RallaVik.DMF.WPFExtensions");
                }

                string binPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                if (string.IsNullOrWhiteSpace(binPath))
                {
                    // Without a folder there is nowhere to probe, so the request is declined
                    // rather than combining a path from an empty base.
                    return null;
                }

                string path = Path.Combine(binPath, asmname.Name + ".dll");
                if (File.Exists(path))
                {
                    // LoadFrom binds the file by path; if no such file exists null is returned and
                    // the load fails as normal.
                    return Assembly.LoadFrom(path);
                }
                return null;
            }
            catch (Exception)
            {
                //Assembly resolve helper is a static class of the Office assembly, wich also serves up the Propoint assembly.  This means
                //that in Propoint scenarios, the class is loaded but errors are trowed because the assembly doesn't exist.  So catch
                //all exceptions and fail silently
                return null;
            }
        }
    }
}
