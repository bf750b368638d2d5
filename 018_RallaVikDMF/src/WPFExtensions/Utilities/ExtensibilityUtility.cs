using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using DMFUtilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// The plug-in host: one MEF catalog over the program's folder and its Extensions folder (with subfolders).
    /// Plug-ins export through [DMFExtension]; an export is used only if the host is at least its
    /// MinSupportedVersion and, when it needs a licence, the local service says the licence is held.
    /// Uses no WPF type.
    /// </summary>
    public static class ExtensibilityUtility
    {
        private static readonly Lazy<CompositionContainer> s_container = new Lazy<CompositionContainer>(CreateContainer);

        private static readonly Version s_hostVersion = typeof(ExtensibilityUtility).Assembly.GetName().Version;

        private static CompositionContainer CreateContainer()
        {
            // CodeBase, not Location: a shadow-copying host (Office, test runners) loads the copy from elsewhere.
            string programFolder = Path.GetDirectoryName(new Uri(typeof(ExtensibilityUtility).Assembly.CodeBase).LocalPath);
            string extensionsFolder = Path.Combine(programFolder, "Extensions");
            var files = Directory.GetFiles(programFolder, "*.dll").AsEnumerable();
            if (Directory.Exists(extensionsFolder))
            {
                files = files.Concat(Directory.GetFiles(extensionsFolder, "*.dll", SearchOption.AllDirectories));
            }

            var catalog = new AggregateCatalog();
            foreach (string file in files)
            {
                var types = GetExportingTypes(file);
                if (types.Length > 0)
                {
                    catalog.Catalogs.Add(new TypeCatalog(types));
                }
            }

            return new CompositionContainer(catalog, true);
        }

        /// <summary>
        /// The types of an assembly that carry an export. Assemblies that do not load and types whose
        /// dependencies are missing are left out, so one broken file does not stop the others.
        /// </summary>
        private static Type[] GetExportingTypes(string file)
        {
            Type[] types;
            try
            {
                types = Assembly.LoadFrom(file).GetTypes();
            }
            catch (ReflectionTypeLoadException ex)
            {
                types = ex.Types.Where(t => t != null).ToArray();
            }
            catch (Exception)
            {
                return Type.EmptyTypes;
            }

            return types.Where(t =>
            {
                try
                {
                    // GetMembers loads the base types, as MEF will: a type whose base cannot load here (a WPF command
                    // where there is no WPF) is left out instead of breaking the whole catalog.
                    return t.IsClass && !t.IsAbstract && t.IsDefined(typeof(ExportAttribute), true) && t.GetMembers().Length > 0;
                }
                catch (Exception)
                {
                    return false;
                }
            }).ToArray();
        }

        public static void SatisfyImportsOnce(object part)
        {
            s_container.Value.SatisfyImportsOnce(part);
        }

        /// <summary>
        /// Builds the catalog in the background, so the first import does not wait for it.
        /// </summary>
        public static Task DiscoverExtensionsAsync()
        {
            return Task.Run(() => s_container.Value.Catalog.Parts.Count());
        }

        public static T Import<T>() where T : new()
        {
            var importer = new T();
            SatisfyImportsOnce(importer);
            return importer;
        }

        public static IEnumerable<T> GetSupportedImports<T>(this IEnumerable<Lazy<T, IDictionary<string, object>>> imports)
        {
            if (imports == null)
            {
                return Enumerable.Empty<T>();
            }

            return imports.Where(IsSupported).Select(Create).Where(extension => extension != null).ToList();
        }

        /// <summary>
        /// A plug-in that cannot be created here (a WPF one under Mono) is traced and left out, as a file that does not load is.
        /// </summary>
        private static T Create<T>(Lazy<T, IDictionary<string, object>> import)
        {
            try
            {
                return import.Value;
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Extension {(import.Metadata != null && import.Metadata.TryGetValue(nameof(IDMFExtension.Name), out object name) ? name : null)} could not be created: {ex.GetBaseException().Message}");
                return default;
            }
        }

        /// <summary>
        /// Runs the action on each plug-in; a plug-in that throws is traced and the others still run.
        /// </summary>
        public static void ForEach<T>(this IEnumerable<T> extensions, Action<T> action)
        {
            foreach (var extension in extensions ?? Enumerable.Empty<T>())
            {
                try
                {
                    action(extension);
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Extension {extension?.GetType().FullName} failed: {ex}");
                }
            }
        }

        private static bool IsSupported<T>(Lazy<T, IDictionary<string, object>> import)
        {
            var metadata = import.Metadata ?? new Dictionary<string, object>();
            metadata.TryGetValue(nameof(IDMFExtension.Name), out object name);

            if (metadata.TryGetValue(nameof(IDMFExtension.MinSupportedVersion), out object minVersion) && !string.IsNullOrWhiteSpace(minVersion as string)
                && (!Version.TryParse((string)minVersion, out Version min) || min > s_hostVersion))
            {
                Trace.WriteWarning($"Extension {name} needs version {minVersion}; this is {s_hostVersion}. It is not loaded.");
                return false;
            }

            bool needsLicence = metadata.TryGetValue(nameof(IDMFExtension.RequiresLicence), out object requires) && requires is true
                || metadata.TryGetValue(nameof(IDMFExtension.ExcludesEvaluationLicence), out object excludes) && excludes is true;
            if (!needsLicence)
            {
                return true;
            }

            var extension = Create(import);
            if (extension == null)
            {
                return false;
            }

            string typeName = extension.GetType().AssemblyQualifiedName;
            if (IsExtensionLicensed(typeName))
            {
                return true;
            }

            Trace.WriteWarning($"Extension {name} ({typeName}) is not licensed. It is not loaded.");
            return false;
        }

        /// <summary>
        /// Asks the local service; no answer counts as no licence.
        /// </summary>
        private static bool IsExtensionLicensed(string assemblyQualifiedTypeName)
        {
            bool licensed = false;
            try
            {
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(service => licensed = service.IsExtensionLicensed(assemblyQualifiedTypeName));
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Could not check the licence of {assemblyQualifiedTypeName}: {ex.Message}");
                return false;
            }

            return licensed;
        }
    }
}
