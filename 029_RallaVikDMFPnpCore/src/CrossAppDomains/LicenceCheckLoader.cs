using RallaVik.DMF.PnpCore.CrossAppDomains.Operations;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;
using System;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;

namespace RallaVik.DMF.PnpCore.CrossAppDomains
{
    /// <summary>
    /// The Licence Check AppDomain utility.
    /// This is used to create remote AppDomains for Licence Check process isolation.
    /// Provides a loose cross-domain API wrapper for the AppDomain creation and entering.
    /// Instantiates the appropriate types that need to be invoked in the remote AppDomain.
    ///
    /// IMPORTANT Note: the Licence Check DLLs operates under the CSOM flavour it was compiled 
    /// for. 
    ///
    /// e.g. If Licence Check DLL is compiled for CSOM 2013, then it can only operate against 
    /// 2013 CSOM despite the host CSOM flavour.
    /// </summary>
    [Serializable]
    internal class LicenceCheckLoader : IDisposable
    {
        private bool _disposed;
        private readonly string _webApplicationUrl;
        private readonly string _licenceDirectory;
        private readonly string _licenceCheckAssemblyDirectory;
        private readonly string _sourceDirectory;
        private readonly string _csomDirectory;
        private readonly string _executingAssemblyDirectory;
        private readonly IClientContextFactory _factory;
        private AppDomain _licenceCheckAppDomain;
        private readonly string[] _directories;

        /// <summary>
        /// Initialises the cross app domain licence check loader.
        /// </summary>
        /// <param name="webApplicationUrl">The web application URL.</param>
        /// <param name="clientContextFactory">The client context factory.</param>
        /// <param name="licenceDirectory">The licence directory.</param>
        /// <param name="licenceCheckAssemblyDirectory">The licence check assembly directory.</param>
        /// <param name="sourceDirectory">The source directory.</param>
        /// <param name="csomDirectory">The config solution model directory.</param>
        /// <exception cref="RallaVik.DMF.PnpCore.CrossAppDomains.AssemblyLoadException"></exception>
        public LicenceCheckLoader(string webApplicationUrl, IClientContextFactory clientContextFactory, string licenceDirectory,
            string licenceCheckAssemblyDirectory, string sourceDirectory, string csomDirectory)
        {
            // Any failure while setting fields, creating the AppDomain or hooking the resolver is
            // rethrown as AssemblyLoadException, keeping only the original message; the stack
            // trace and inner exception are dropped.
            try
            {
                this._webApplicationUrl = webApplicationUrl;
                this._licenceDirectory = licenceDirectory;
                this._factory = clientContextFactory;
                this._licenceCheckAssemblyDirectory = licenceCheckAssemblyDirectory;
                this._sourceDirectory = sourceDirectory;
                this._csomDirectory = csomDirectory;
                // Location of this loader assembly; it is one of the probe folders handed to the
                // remote AppDomain.
                _executingAssemblyDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                // ReSharper disable once AssignNullToNotNullAttribute
                this._licenceCheckAppDomain =
                    AppDomain.CreateDomain(
                        $"LicenceCheck_AppDomain_{Guid.NewGuid()}", null,
                        new AppDomainSetup
                        {
                            ApplicationName = "LicenceCheck",
                            // ReSharper disable once AssignNullToNotNullAttribute
                            ApplicationBase = this._licenceCheckAssemblyDirectory
                        });

                // Probe order matters: the remote resolver returns the first folder holding a
                // matching file name, so the source folder wins over the licence check folder,
                // then this assembly's folder, then the CSOM folder.
                _directories = new[] { _sourceDirectory, _licenceCheckAssemblyDirectory, _executingAssemblyDirectory, _csomDirectory };

                // Hooked on the host AppDomain so that types unwrapped from the remote domain can
                // be resolved here; Dispose unhooks it, so a loader that is never disposed keeps
                // this handler and the instance alive.
                AppDomain.CurrentDomain.AssemblyResolve += this.CurrentDomain_AssemblyResolve;
            }
            catch (Exception ex)
            {
                // ReSharper disable once ArrangeStaticMemberQualifier
                throw new AssemblyLoadException(
                    $"LicenceCheckLoader Constructor(webApplicationUrl:'{webApplicationUrl}', " +
                    $"_licenceCheckAssemblyDirectory:'{_licenceCheckAssemblyDirectory}') failed. " + ex.Message);
            }
        }


        /// <summary>
        /// Gets the licences.
        /// </summary>
        /// <returns></returns>
        /// <exception cref="RallaVik.DMF.PnpCore.CrossAppDomains.AssemblyLoadException"></exception>
        public ILicenceCheckResult GetLicences()
        {
            // A new ConfigureAppDomain is created in the remote domain on every call, and each one
            // adds its own AssemblyResolve handler there; calling repeatedly on one loader stacks
            // handlers.
            ConfigureAppDomain configureAppDomain =
                // ReSharper disable once AssignNullToNotNullAttribute
                (ConfigureAppDomain)this._licenceCheckAppDomain.CreateInstanceFromAndUnwrap(
                    Assembly.GetAssembly(typeof(ConfigureAppDomain)).Location,
                    typeof(ConfigureAppDomain).FullName,
                    true,
                    BindingFlags.Default,
                    null,
                    new object[] { _directories },
                    null,
                    null);

            // Order must match the GetLicencesOperation constructor parameters exactly, because
            // CreateInstanceFromAndUnwrap binds them by position.
            object[] args = new object[] { _factory, _webApplicationUrl, _licenceDirectory, _licenceCheckAssemblyDirectory, _directories };

            GetLicencesOperation getLicencesOperation;

            try
            {
                // The resolver must be hooked before the operation type is created, or its
                // dependencies in the probe folders cannot be found while the instance is built.
                configureAppDomain.Hookup_AssemblyResolver();

                // ReSharper disable once AssignNullToNotNullAttribute
                // ReSharper disable once PossibleNullReferenceException
                getLicencesOperation =
                    (GetLicencesOperation)this._licenceCheckAppDomain.CreateInstanceFromAndUnwrap(
                        Assembly.GetAssembly(typeof(GetLicencesOperation)).Location,
                        typeof(GetLicencesOperation).FullName, true, BindingFlags.Default, null, args, null, null);
            }
            catch (SerializationException ex)
            {
                // ReSharper disable once ArrangeStaticMemberQualifier
                throw new AssemblyLoadException(
                    "SerializationException - Failed to create instance of type GetLicencesOperation in LicenceCheck app domain. " + ex.Message);
            }
            catch (System.Exception ex)
            {
                // ReSharper disable once ArrangeStaticMemberQualifier
                throw new AssemblyLoadException(
                    "Failed to create instance of type GetLicencesOperation in LicenceCheck app domain. " + ex.Message +
                    (ex.InnerException != null && !string.IsNullOrWhiteSpace(ex.InnerException.Message)
                        ? " Inner Exception : " + ex.InnerException.Message
                        : string.Empty));
            }

            // Runs in the remote AppDomain; the result is marshalled back across the boundary.
            return getLicencesOperation.Execute();
        }

        /// <summary>
        /// Checks the licence.
        /// </summary>
        /// <returns></returns>
        /// <exception cref="RallaVik.DMF.PnpCore.CrossAppDomains.AssemblyLoadException"></exception>
        public ILicenceCheckResult CheckLocalLicence()
        {
            // Same setup as GetLicences; each call adds another resolver handler to the remote
            // domain.
            ConfigureAppDomain configureAppDomain =
                // ReSharper disable once AssignNullToNotNullAttribute
                (ConfigureAppDomain)this._licenceCheckAppDomain.CreateInstanceFromAndUnwrap(
                    Assembly.GetAssembly(typeof(ConfigureAppDomain)).Location,
                    typeof(ConfigureAppDomain).FullName,
                    true,
                    BindingFlags.Default,
                    null,
                    new object[] { _directories },
                    null,
                    null);

            // Bound by position to the CheckLocalLicenceOperation constructor; _licenceDirectory
            // fills its clientLicenceDirectory parameter.
            object[] args = new object[] { _factory, _webApplicationUrl, _licenceDirectory, _licenceCheckAssemblyDirectory, _directories };

            CheckLocalLicenceOperation checkLocalLicenceOperation;

            try
            {
                configureAppDomain.Hookup_AssemblyResolver();

                // ReSharper disable once AssignNullToNotNullAttribute
                // ReSharper disable once PossibleNullReferenceException
                checkLocalLicenceOperation =
                    (CheckLocalLicenceOperation)this._licenceCheckAppDomain.CreateInstanceFromAndUnwrap(
                        Assembly.GetAssembly(typeof(CheckLocalLicenceOperation)).Location,
                        typeof(CheckLocalLicenceOperation).FullName, true, BindingFlags.Default, null, args, null, null);
            }
            catch (SerializationException ex)
            {
                // ReSharper disable once ArrangeStaticMemberQualifier
                throw new AssemblyLoadException(
                    "SerializationException - Failed to create instance of type CheckLocalLicenceOperation in LicenceCheck app domain. " + ex.Message);
            }
            catch (System.Exception ex)
            {
                // ReSharper disable once ArrangeStaticMemberQualifier
                throw new AssemblyLoadException(
                    "Failed to create instance of type CheckLocalLicenceOperation in LicenceCheck app domain. " + ex.Message +
                    (ex.InnerException != null && !string.IsNullOrWhiteSpace(ex.InnerException.Message)
                        ? " Inner Exception : " + ex.InnerException.Message
                        : string.Empty));

            }

            // Runs the local key file check in the remote AppDomain.
            return checkLocalLicenceOperation.Execute();
        }

        /// <summary>
        /// Host-side fallback: tries the normal load first, then looks for "&lt;simple
        /// name&gt;.dll" beside this assembly only. It does not use _directories.
        /// </summary>
        private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            try
            {
                // Assembly.Load can raise AssemblyResolve again for the same name; exceptions are
                // swallowed so the file fallback below still runs.
                Assembly foundAssembly = Assembly.Load(args.Name);

                if (foundAssembly != null)
                {
                    return foundAssembly;
                }
            }
            catch { }

            string[] nameParts = args.Name.Split(',');

            // Only full display names such as "Name, Version=..." are handled; a bare simple name
            // returns null.
            if (nameParts.Length > 1)
            {
                string assemblyName = nameParts[0].Trim();

                string assemblyPath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), assemblyName + ".dll");

                if (File.Exists(assemblyPath))
                {
                    Assembly loadedAssembly = Assembly.LoadFrom(assemblyPath);

                    return loadedAssembly;
                }
            }

            // Null lets the runtime report the usual load failure.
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
            // Repeat calls do nothing once _disposed is set.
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
                            // A first unload failure is retried once after 100 ms; a second
                            // failure is ignored and the domain may stay loaded.
                            System.Threading.Thread.Sleep(100);
                            this.TryUnloadPnpCoreAppDomain();
                        }
                        catch (Exception)
                        {
                        }
                    }
                    finally
                    {
                        // Unhooked in finally so the host handler is removed even if both unload
                        // attempts fail.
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
            if (this._licenceCheckAppDomain != null)
            {
                AppDomain.Unload(this._licenceCheckAppDomain);
                // Nulled so a later call skips Unload on a domain that is already gone.
                this._licenceCheckAppDomain = null;
            }
        }
    }
}
