using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared.Domain.Paths;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using RallaVik.DMF.PnpCore.CrossAppDomains.Models;
using RallaVik.DMF.PnpCore.Domain.SP;
namespace RallaVik.DMF.PnpCore.CrossAppDomains
{
    /// <summary>
    /// The OfficeDevPnP Core AppDomain utility.
    /// This is used to create remote AppDomains for OfficeDevPnP Core process isolation.
    /// Ensures DMF DMF extension PnP Core operations are unbenholden to the PnP Core.
    /// Provides a loose cross-domain API wrapper for the AppDomain creation and entering.
    /// Instantiates the appropriate types that need to be invoked in the remote AppDomain.
    /// Simply sets the ApplicationBase to a PnP Core Installation and marshalls the ProvisioningTemplate across the AppDomain boundary.
    ///
    /// IMPORTANT Note: the PnP Core DLLs operates under the CSOM flavour it was compiled 
    /// for. 
    ///
    /// e.g. If PnP Core DLL is compiled for CSOM 2016, then it can only operate against 
    /// 2016 CSOM despite the host CSOM flavour.
    /// </summary>
    [Serializable]
    internal class PnpLoader : IDisposable
    {
        private bool _disposed;
      
        private readonly CsomHelper _csomHelper;

        private readonly string _clientExecutionFolderPath;
        private readonly string _clientCodeBaseFolderPath;
        private readonly string _sourceFolderPath;

        private readonly string _dmfAppDomainFriendlyName;
        private readonly string _dmfFolderPath;
        private readonly string _dmfExtensionSubfolderPath;
        private readonly string _dmfExtensionFolderPath;

        private AppDomain _pnpCoreAppDomain;
        private readonly string _pnpCoreAssemblyVersion;
        private readonly string _pnpCoreAssemblyFullName;
        private readonly string _pnpCoreRootFolderPath;
        private readonly string _pnpCoreAssemblyFolderPath;
        private readonly string _pnpCoreDependenciesFolderPath;

        private readonly string _executingAssemblyFolderPath;
        private readonly bool _standalone;
        private readonly IClientContextFactory _factory;
        private readonly string[] _directories;

        [ThreadStatic]
        private static bool _resolvingAssembly;

        /// <summary>
        /// Initialises the cross app domain pnp loader.
        /// </summary>
        /// <param name="pnpCoreAssemblyVersion">The PnP Core Assembly Version to target.</param>
        /// <param name="dmfExtensionSubfolderPath">The DMF directory to resolve manifests from.</param>
        /// <param name="fullWebUrl">The SharePoint version the tenant/site collection is on.</param>
        /// <param name="standalone">MIVEREN or DMF variation of the PnP Core.
        ///  - MIVEREN variation is targeted  in $ProgramFiles$ and the installed location regsitry key defauts to UDMF VSTO installation
        ///  - DMF variation is targeted to "DMF exe running location" subfolder in the regsitry key provided
        /// </param>
        /// <param name="clientExecutionFolderPath">The client execution assemblies location.</param>
        /// <param name="clientCodeBaseFolderPath">The client codebase assemblies location.</param>
        /// <param name="sourceFolderPath">The source assebmlies location.</param>
        /// <param name="clientContextFactory">The CSOM client context factory.</param>
        /// <exception cref="RallaVik.DMF.PnpCore.CrossAppDomains.AssemblyLoadException"></exception>
        public PnpLoader(string pnpCoreAssemblyVersion, string dmfExtensionSubfolderPath, string fullWebUrl, bool standalone,
            string clientExecutionFolderPath, string clientCodeBaseFolderPath, string sourceFolderPath, IClientContextFactory clientContextFactory)
        {
            // Any failure, including the SharePoint version lookup, surfaces as
            // AssemblyLoadException with only the inner message.
            try
            {
                this._csomHelper = new CsomHelper(clientContextFactory);
                this._standalone = standalone;
                this._factory = clientContextFactory;
                this._clientExecutionFolderPath = clientExecutionFolderPath;
                this._clientCodeBaseFolderPath = clientCodeBaseFolderPath;
                this._sourceFolderPath = sourceFolderPath;

                // Get friendly name for this we are operating in
                this._dmfAppDomainFriendlyName = AppDomain.CurrentDomain.FriendlyName;

                // Standalone runs skip the installed-location lookup and fall back to the host
                // ApplicationBase below.
                if (!this._standalone)
                {
                    // Running as DMF Extension, need to reference DMF his exe running folder
                    this._dmfFolderPath = InstallLocationHelper.GetDMFInstallLocation();
                }

                // Also covers a non-standalone run whose install location comes back empty or
                // whitespace.
                if (string.IsNullOrWhiteSpace(this._dmfFolderPath))
                {
                    this._dmfFolderPath = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
                }

                this._dmfExtensionSubfolderPath = dmfExtensionSubfolderPath;
                // Null when standalone; the remote resolver skips null entries in _directories.
                this._dmfExtensionFolderPath = this._standalone ? null : Path.Combine(this._dmfFolderPath, "Extensions", this._dmfExtensionSubfolderPath);

                this._executingAssemblyFolderPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                this._pnpCoreAssemblyVersion = pnpCoreAssemblyVersion;
                this._pnpCoreAssemblyFullName = $"OfficeDevPnP.Core, Version={this._pnpCoreAssemblyVersion}, Culture=neutral, PublicKeyToken=null";

                this._pnpCoreRootFolderPath = FilePaths.ProgramFiles_MIVEREN_PnpCore_Location;

                // Calls SharePoint to find the version, so building a loader needs the site
                // reachable; an unknown version makes the constructor fail.
                this._pnpCoreAssemblyFolderPath = Path.Combine(this._pnpCoreRootFolderPath, this.DeterminePnpCoreSharePointVersionFolder(fullWebUrl));
                this._pnpCoreDependenciesFolderPath = FilePaths.ProgramFiles_MIVEREN_Dependencies_Location;

                // ApplicationBase is the shared dependencies folder, not the version folder; the
                // version-specific PnP assembly is located through _pnpCoreAssemblyFolderPath
                // passed to each operation.
                this._pnpCoreAppDomain = AppDomain.CreateDomain(
                    $"PnpCore_AppDomain_{Guid.NewGuid()}", null,
                    new AppDomainSetup
                    {
                        ApplicationName = "PnpCore",
                        // ReSharper disable once AssignNullToNotNullAttribute
                        ApplicationBase = this._pnpCoreDependenciesFolderPath,
                        // Inherit the Config File from current AppDomain (DMF Config)
                        ConfigurationFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile,
                        // Enable binding redirects (e.g. to the Newtonsoft version the host is using)
                        DisallowBindingRedirects = false
                    });

                // First match wins in the remote resolver, so the source folder outranks the
                // client, DMF, extension, executing and standalone folders; null or blank entries
                // are skipped.
                this._directories = new[] { this._sourceFolderPath, this._clientExecutionFolderPath, this._clientCodeBaseFolderPath, this._dmfFolderPath, this._dmfExtensionFolderPath, this._executingAssemblyFolderPath, FilePaths.ProgramFiles_MIVEREN_Standalone_Location };

                // Unhooked in Dispose; until then every host resolve event passes through this
                // handler.
                AppDomain.CurrentDomain.AssemblyResolve += this.CurrentDomain_AssemblyResolve;
            }
            catch (Exception ex)
            {
                // ReSharper disable once ArrangeStaticMemberQualifier
                throw new AssemblyLoadException(
                    $"PnpLoader Constructor(pnpCoreAssemblyVersion:'{pnpCoreAssemblyVersion}'," +
                    $"dmfExtensionSubfolderPath:'{dmfExtensionSubfolderPath}',fullWebUrl:'{fullWebUrl}'," +
                    $"standalone:{standalone},clientExecutionFolderPath:'{clientExecutionFolderPath}'," +
                    $"clientCodeBaseFolderPath:'{clientCodeBaseFolderPath}') failed. " + ex.Message);
            }
        }

        /// <summary>
        /// Maps the detected version to a subfolder of the PnP Core root, e.g. SP2016 gives
        /// "&lt;root&gt;\SP2016"; any other value throws.
        /// </summary>
        private string DeterminePnpCoreSharePointVersionFolder(string fullWebUrl)
        {
            SpVersionType spVersionType = SharePointHelper.GetSharePointVersion(this._csomHelper, fullWebUrl);

            switch (spVersionType)
            {
                case SpVersionType.SPOnline:
                    return "SPOnline";
                case SpVersionType.SP2019:
                    return "SP2019";
                case SpVersionType.SP2016:
                    return "SP2016";
                case SpVersionType.SP2013:
                    return "SP2013";
                default:
                    throw new ApplicationException(
                        $"PnpLoader.DeterminePnpCoreSharePointVersionFolder(fullWebUrl:'{fullWebUrl}')." +
                        $" Unknown SharePoint Version encountered");
            }
        }

        /// <summary>
        /// Each template runs in turn in the same remote domain; a failure on one throws and the
        /// templates after it are not applied.
        /// </summary>
        public void ApplyTemplate(ApplyTemplateDefinition applyTemplateDefinition)
        {
            foreach (var templateDefinition in applyTemplateDefinition.TemplateDefinitions)
            {
                // Created anew per template, so a definition with three templates adds three
                // resolver handlers to the remote domain.
                Operations.ConfigureAppDomain configureAppDomain =
                    // ReSharper disable once AssignNullToNotNullAttribute
                    (Operations.ConfigureAppDomain)this._pnpCoreAppDomain.CreateInstanceFromAndUnwrap(
                        Assembly.GetAssembly(typeof(Operations.ConfigureAppDomain)).Location,
                        typeof(Operations.ConfigureAppDomain).FullName,
                        true,
                        BindingFlags.Default,
                        null,
                        new object[] { _directories },
                        null,
                        null);

                // Bound by position to the ApplyTemplateOperation constructor; the handler
                // sequence crosses as one string, e.g. [1, 4, 2] becomes "1;4;2".
                object[] args = new object[]
                {
                    this._factory, this._pnpCoreAssemblyFullName, this._pnpCoreAssemblyFolderPath,
                    this._pnpCoreDependenciesFolderPath, this._dmfFolderPath, this._dmfExtensionFolderPath,
                    this._executingAssemblyFolderPath, this._dmfAppDomainFriendlyName, this._clientExecutionFolderPath,
                    this._clientCodeBaseFolderPath, applyTemplateDefinition.FullWebUrl, templateDefinition.TemplateFilePath, SerialiseSequenceOfHandlersToProcess(templateDefinition.SequenceOfHandlersToProcess)
                };

                Operations.ApplyTemplateOperation pnpOperation;

                try
                {
                    configureAppDomain.Hookup_AssemblyResolver();

                    // ^^^^^^^^^ ^^^^^^^^^ ^^^^^^^^^ APPDOMAIN BOUNDARY ^^^^^^^^^ *^^^^^^^*^^^^^^*^^^^^^

                    // ReSharper disable once AssignNullToNotNullAttribute
                    // ReSharper disable once PossibleNullReferenceException
                    pnpOperation =
                        (Operations.ApplyTemplateOperation)this._pnpCoreAppDomain.CreateInstanceFromAndUnwrap(
                            Assembly.GetAssembly(typeof(Operations.ApplyTemplateOperation)).Location,
                            typeof(Operations.ApplyTemplateOperation).FullName,
                            true,
                            BindingFlags.Default,
                            null,
                            args,
                            null,
                            null);
                }
                catch (System.Runtime.Serialization.SerializationException ex)
                {
                    // ReSharper disable once ArrangeStaticMemberQualifier
                    throw new AssemblyLoadException(
                        "SerializationException - Failed to create instance of type ApplyTemplateOperation in PnpCore app domain. " + ex.Message);
                }
                catch (System.Exception ex)
                {
                    // ReSharper disable once ArrangeStaticMemberQualifier
                    throw new AssemblyLoadException(
                        "Failed to create instance of type ApplyTemplateOperation in PnpCore app domain. " + ex.Message +
                        (ex.InnerException != null && !string.IsNullOrWhiteSpace(ex.InnerException.Message) ? " Inner Exception : " + ex.InnerException.Message : string.Empty));
                }

                // Runs in the PnP Core AppDomain.
                pnpOperation.Execute();
            }
        }

        public void GetTemplate(ExportTemplateDefinition exportTemplateDefinition)
        {
            // Same setup as ApplyTemplate, for one export.
            Operations.ConfigureAppDomain configureAppDomain =
                // ReSharper disable once AssignNullToNotNullAttribute
                (Operations.ConfigureAppDomain)this._pnpCoreAppDomain.CreateInstanceFromAndUnwrap(
                    Assembly.GetAssembly(typeof(Operations.ConfigureAppDomain)).Location,
                    typeof(Operations.ConfigureAppDomain).FullName,
                    true,
                    BindingFlags.Default,
                    null,
                    new object[] { _directories },
                    null,
                    null);

            // Bound by position to the GetTemplateOperation constructor; HandlersToProcess must be
            // an int to match its last parameter.
            object[] args = new object[]
            {
                this._factory, this._pnpCoreAssemblyFullName, this._pnpCoreAssemblyFolderPath,
                this._pnpCoreDependenciesFolderPath, this._dmfFolderPath, this._dmfExtensionFolderPath,
                this._executingAssemblyFolderPath, this._dmfAppDomainFriendlyName, this._clientExecutionFolderPath,
                this._clientCodeBaseFolderPath, exportTemplateDefinition.FullWebUrl, exportTemplateDefinition.ExportDirectory, exportTemplateDefinition.ExportFilesDirectory, exportTemplateDefinition.ExportDateTimeString, exportTemplateDefinition.HandlersToProcess
            };

            Operations.GetTemplateOperation pnpOperation;

            try
            {
                configureAppDomain.Hookup_AssemblyResolver();

                // ReSharper disable once AssignNullToNotNullAttribute
                // ReSharper disable once PossibleNullReferenceException
                pnpOperation =
                    (Operations.GetTemplateOperation)this._pnpCoreAppDomain.CreateInstanceFromAndUnwrap(
                        Assembly.GetAssembly(typeof(Operations.GetTemplateOperation)).Location,
                        typeof(Operations.GetTemplateOperation).FullName,
                        true,
                        BindingFlags.Default,
                        null,
                        args,
                        null,
                        null);
            }
            catch (SerializationException ex)
            {
                // ReSharper disable once ArrangeStaticMemberQualifier
                throw new AssemblyLoadException(
                    "Failed to create instance of type GetTemplateOperation in PnpCore app domain. " + ex.Message);
            }
            catch (System.Exception ex)
            {
                // ReSharper disable once ArrangeStaticMemberQualifier
                throw new ApplicationException(
                    "Failed to create instance of type GetTemplateOperation in PnpCore app domain. " + ex.Message +
                    (ex.InnerException != null && !string.IsNullOrWhiteSpace(ex.InnerException.Message) ? " Inner Exception : " + ex.InnerException.Message : string.Empty));

            }

            pnpOperation.Execute();
        }

        /// <summary>
        /// An empty list gives an empty string; a null list throws.
        /// </summary>
        private string SerialiseSequenceOfHandlersToProcess(List<int> sequenceOfHandlersToProcess)
        {
            return string.Join(";", sequenceOfHandlersToProcess.Select(x => x.ToString()).ToArray());
        }

        /// <summary>
        /// Only names containing "rallavik.dmf.pnpcore" (any case) are handled; all others return
        /// null so other resolvers or the runtime deal with them.
        /// </summary>
        private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {

            if (args.Name == null || args.Name.IndexOf("rallavik.dmf.pnpcore", StringComparison.OrdinalIgnoreCase) < 0 || _resolvingAssembly)
            {
                return null;
            }

            try
            {
                // May raise the event again for the same name; any exception falls through to the
                // file lookup.
                Assembly foundAssembly;
                _resolvingAssembly = true;
                try
                {
                    foundAssembly = Assembly.Load(args.Name);
                }
                finally
                {
                    _resolvingAssembly = false;
                }

                if (foundAssembly != null)
                {
                    return foundAssembly;
                }
            }
            catch { }

            string[] nameParts = args.Name.Split(',');

            if (nameParts.Length > 1)
            {
                string assemblyName = nameParts[0].Trim();

                // Looks only beside this assembly, not in _directories.
                string assemblyPath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), assemblyName + ".dll");

                if (File.Exists(assemblyPath))
                {
                    Assembly loadedAssembly = Assembly.LoadFrom(assemblyPath);

                    return loadedAssembly;
                }
            }

            return null;
        }

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        /// <param name="disposing">
        /// <c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            // Same as the licence loader: a single unload retry after 100 ms, with the host
            // handler always removed.
            if (!this._disposed)
            {
                if (disposing)
                {
                    try
                    {
                        this.TryUnloadPnpCoreAppDomain();
                    }
                    catch (Exception)
                    {
                        try
                        {
                            System.Threading.Thread.Sleep(100);
                            this.TryUnloadPnpCoreAppDomain();
                        }
                        catch (Exception)
                        {
                        }
                    }
                    finally
                    {
                        AppDomain.CurrentDomain.AssemblyResolve -=
                            this.CurrentDomain_AssemblyResolve;
                    }
                }
                this._disposed = true;
            }
        }

        private void TryUnloadPnpCoreAppDomain()
        {
            // ReSharper disable once AssignNullToNotNullAttribute
            if (this._pnpCoreAppDomain != null)
            {
                AppDomain.Unload(this._pnpCoreAppDomain);
                this._pnpCoreAppDomain = null;
            }
        }
    }
}
