/*
 * Forwards provisioning requests to an IntegrationProcessor type that is loaded at run time from a
 * DLL in a fixed standalone folder, and calls its static methods by reflection. Around each
 * reflective call, an AppDomain assembly-resolve handler is hooked so that missing dependencies
 * load from a dependencies folder, and it is unhooked in a finally block. Create and add requests
 * wrap their interface argument in a domain object and share one invocation path, which passes the
 * client folders, the factories and settings-derived folders. Reference-data lookups skip
 * reflection and read from ReferenceDataHelper.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared.Domain.Paths;
using RallaVik.Solutions.Provisioning.Shared.Domain.SP;
using RallaVik.Solutions.Provisioning.Shared.Domain.TM;
using RallaVik.Solutions.Provisioning.Shared.Helpers;

namespace RallaVik.Solutions.Provisioning.Shared
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class ProvisioningClient : IProvisioningClient
    {
        private readonly IProvisioningSettings _provisioningSetting;

        /// <summary>
        /// Static because the resolve handler is static and cannot reach instance fields, so the
        /// folder is shared by all instances and set again on every hook.
        /// </summary>
        private static string s_dependenciesFolder;
        private readonly IClientContextFactory _csomFactory;
        private readonly IHttpClientFactory _httpClientFactory;
        /// <summary>
        /// Stays null when CodeBase is blank, when its local path is not an existing file, or when
        /// parsing it throws.
        /// </summary>
        private readonly string _clientCodeBaseFolderPath;
        private readonly string _clientExecutionFolderPath;

        /// <summary>
        /// Leaves every instance field unset, so the factories, settings and both folder paths are
        /// null.
        /// </summary>
        public ProvisioningClient()
        {
        }

        public ProvisioningClient(IClientContextFactory csomFactory, IHttpClientFactory httpClientFactory, IProvisioningSettings provisioningSettings)
        {
            _provisioningSetting = provisioningSettings;
            _csomFactory = csomFactory;
            _httpClientFactory = httpClientFactory;
            // Location is the file path of the loaded assembly, so this is the folder it was
            // actually loaded from.
            _clientExecutionFolderPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            if (!string.IsNullOrWhiteSpace(Assembly.GetExecutingAssembly().CodeBase))
            {
                try
                {
                    string localName = new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath;
                    if (File.Exists(localName))
                    {
                        _clientCodeBaseFolderPath = Path.GetDirectoryName(localName);
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        #region IProvisioningClient Members

        public ILicenceCheckResult CheckLicence(string url)
        {
            try
            {
                // Hooked before the processor DLL is loaded so any dependency it needs can resolve
                // from the dependencies folder during load and invocation.
                HookupAssemblyResolver();
                Type processType = GetIntegrationProcessorType();
                string checkMethodName = "CheckLicence";
                MethodInfo processMethod = processType.GetMethod(checkMethodName) ?? throw new IntegrationException(string.Format("Unable to resolve the {0} method.", checkMethodName));
                string sourceFolderPath = GetSourceFolderPath();
                string licenceFolderPath = GetLicenceFolderPath();
                // The array order must match the parameter order of the target method, and the
                // null target passed to Invoke means a static method.
                object[] methodParameters = { url, _clientExecutionFolderPath, _clientCodeBaseFolderPath, sourceFolderPath, _csomFactory, _httpClientFactory, licenceFolderPath };
                try
                {
                    return (ILicenceCheckResult)processMethod.Invoke(null, methodParameters);
                }
                catch (TargetInvocationException tiEx)
                {
                    // Rethrowing the inner exception gives callers the processor's own exception
                    // rather than the reflection wrapper.
                    throw tiEx.InnerException;
                }
            }
            finally
            {
                UnhookAssemblyResolver();
            }
        }

        public IConfigurationCheckResult CheckConfiguration()
        {
            try
            {
                HookupAssemblyResolver();
                Type processType = GetIntegrationProcessorType();
                string checkMethodName = "CheckConfiguration";
                MethodInfo processMethod = processType.GetMethod(checkMethodName) ?? throw new IntegrationException(string.Format("Unable to resolve the {0} method.", checkMethodName));

                try
                {
                    // Passing null arguments means the target method takes no parameters.
                    return (IConfigurationCheckResult)processMethod.Invoke(null, null);
                }
                catch (TargetInvocationException tiEx)
                {
                    throw tiEx.InnerException;
                }
            }
            finally
            {
                UnhookAssemblyResolver();
            }
        }

        public IResult AddToList(ISpAddToList addToList)
        {
            // The list request is wrapped in an SpAddToLibrary object before execution.
            return ExecuteSpObject(new SpAddToLibrary(addToList));
        }

        public IResult AddToSite(ISpAddToSite addToSite)
        {
            return ExecuteSpObject(new SpAddToSite(addToSite));
        }

        public IResult AddToSiteCollection(ISpAddToSiteCollection addToSiteCollection)
        {
            return ExecuteSpObject(new SpAddToSiteCollection(addToSiteCollection));
        }

        public IResult CreateChannel(ITmChannel channel)
        {
            return ExecuteSpObject(new TmChannel(channel));
        }

        public IResult CreateList(ISpList list)
        {
            return ExecuteSpObject(new SpList(list));
        }

        public IResult CreateSite(ISpSite site)
        {
            return ExecuteSpObject(new SpSite(site));
        }

        public IResult CreateSiteCollection(ISpSiteCollection siteCollection)
        {
            return ExecuteSpObject(new SpSiteCollection(siteCollection));
        }

        public IResult CreateTeam(ITmTeam team)
        {
            return ExecuteSpObject(new TmTeam(team));
        }

        public IResult CreateDocumentSet(IDocumentSet documentSet)
        {
            return ExecuteSpObject(new SpDocumentSet(documentSet));
        }

        public ILanguage[] GetLanguages()
        {
            // ToArray returns a fresh array built from the helper's sequence.
            return ReferenceDataHelper.GetLanguages().ToArray();
        }

        public ILocale[] GetLocales()
        {
            return ReferenceDataHelper.GetLocales().ToArray();
        }

        public ISiteTemplate[] GetSiteTemplates()
        {
            return ReferenceDataHelper.GetSiteTemplates().ToArray();
        }

        public ITimezone[] GetTimezones()
        {
            return ReferenceDataHelper.GetTimezones().ToArray();
        }
        #endregion

        #region Helper Methods

        /// <summary>
        /// Shared by all create and add requests: it resolves ExecuteSpObject on the processor
        /// type, invokes it statically with the wrapped object in first position, casts the result
        /// to IResult, and always unhooks the resolver, even when loading or invocation throws.
        /// </summary>
        private IResult ExecuteSpObject(SpObject spObject)
        {
            try
            {
                HookupAssemblyResolver();
                Type processType = GetIntegrationProcessorType();
                string createMethodName = "ExecuteSpObject";
                MethodInfo processMethod = processType.GetMethod(createMethodName) ?? throw new IntegrationException(string.Format("Unable to resolve the {0} method.", createMethodName));
                string sourceFolderPath = GetSourceFolderPath();
                string licenceFolderPath = GetLicenceFolderPath();
                object[] methodParameters = { spObject, _clientExecutionFolderPath, _clientCodeBaseFolderPath, sourceFolderPath, _csomFactory, _httpClientFactory, licenceFolderPath };
                try
                {
                    return (IResult)processMethod.Invoke(null, methodParameters);
                }
                catch (TargetInvocationException tiEx)
                {
                    throw tiEx.InnerException;
                }
            }
            finally
            {
                UnhookAssemblyResolver();
            }
        }

        private Type GetIntegrationProcessorType()
        {
            //We construct the path to the standalone DLL using the known location for the standalone EXE and the assumption the standalone DLL is in the same folder
            string standaloneDllLocation = Path.Combine(FilePaths.ProgramFiles_MIVEREN_Standalone_Location, "RallaVik.DMF.PnpCore.dll");
            // A missing DLL fails early with an IntegrationException that names the full path,
            // before any load is attempted.
            if (!File.Exists(standaloneDllLocation))
            {
                throw new IntegrationException(string.Format("The RallaVik.DMF.PnpCore.dll file does not exist at the following location '{0}'.", standaloneDllLocation));
            }
            // GetType returns null when the named type is absent from the loaded assembly, which
            // is turned into an IntegrationException.
            return Assembly
                .LoadFrom(standaloneDllLocation)
                .GetType("RallaVik.DMF.PnpCore.IntegrationProcessor") ?? throw new IntegrationException("Unable to resolve the RallaVik.DMF.PnpCore.IntegrationProcessor type.");
        }

        private string GetSourceFolderPath()
        {
            // The property is looked up on the runtime type by reflection; a property implemented
            // only explicitly through the interface is not public on that type, so it is not found
            // and null is returned instead of the value.
            bool sourceFolderPropertyExists = _provisioningSetting.GetType().GetProperty("SourceFolderPath") != null;
            if (!sourceFolderPropertyExists)
            {
                return null;
            }
            return _provisioningSetting.SourceFolderPath;
        }

        private string GetLicenceFolderPath()
        {
            // Follows the same pattern as the source folder lookup: it returns null when the
            // runtime type exposes no public property of this name.
            bool licenceFolderPropertyExists = _provisioningSetting.GetType().GetProperty("LicenceFolderPath") != null;
            if (!licenceFolderPropertyExists)
            {
                return null;
            }
            return _provisioningSetting.LicenceFolderPath;
        }

        private static void HookupAssemblyResolver()
        {
            s_dependenciesFolder = FilePaths.ProgramFiles_MIVEREN_Dependencies_Location;
            // Each hook adds one handler, so it must be paired with exactly one unhook; the
            // finally blocks in the callers keep that pairing.
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
        }

        private static void UnhookAssemblyResolver()
        {
            // Removing a handler that is not attached has no effect, so unhooking after a failed
            // hook is harmless.
            AppDomain.CurrentDomain.AssemblyResolve -= CurrentDomain_AssemblyResolve;
        }

        private static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            var requestedAssembly = new AssemblyName(args.Name);
            string assemblyName = requestedAssembly.Name + ".dll";
            string path = Path.Combine(s_dependenciesFolder, assemblyName);
            // Returning null tells the runtime this handler could not supply the assembly, so
            // resolution continues as if there were no match.
            return File.Exists(path) ? Assembly.LoadFrom(path) : null;
        }
        #endregion
    }
}
