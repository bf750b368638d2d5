/*
 * Base for operations run inside a separate app domain. The constructor loads the PnP Core
 * assembly from its folder, keeps all folder paths, and hooks the domain's assembly resolution so
 * dependencies are probed in those folders. Derived operations use the loaded assembly and the
 * client context factory. They report failures through AddInnerException and
 * Throw_CrossAppDomain_Exception, which always end in an exception that carries every resolve
 * setting. Because its lease never expires, an instance stays reachable across app domains.
 */
using System;
using System.Reflection;
using System.Text;
using System.Xml.Schema;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.PnpCore.CrossAppDomains.Operations
{
    internal abstract class OperationBase : MarshalByRefObject
    {
        protected readonly Assembly _pnpAssembly;
        protected readonly IClientContextFactory _factory;
        protected readonly string _clientExecutionFolderPath;
        protected readonly string _clientCodeBaseFolderPath;
        protected readonly string _pnpCoreAssemblyFullName;
        protected readonly string _pnpCoreAssemblyFolderPath;
        protected readonly string _pnpCoreDependenciesFolderPath;
        protected readonly string _dmfFolderPath;
        protected readonly string _dmfExtensionFolderPath;
        protected readonly string _dmfExecutingAssemblyFolderPath;
        protected readonly string _dmfAppDomainFriendlyName;
        protected readonly string[] _directories;

        public override object InitializeLifetimeService()
        {
            // The handler will now never expire
            return null;
        }

        protected OperationBase(IClientContextFactory factory, string pnpCoreAssemblyFullName, string pnpCoreAssemblyFolderPath,  string pnpCoreDependenciesFolderPath,
            string dmfFolderPath, string dmfExtensionFolderPath, string dmfExecutingAssemblyFolderPath, string dmfAppDomainFriendlyName, string clientExecutionFolderPath,
            string clientCodeBaseFolderPath)
        {
            // This Assembly is loaded in the new app domain, the same way PnPCoreComponentHandler assemblies are loaded in to AppDomain.CreateDomain() e.g.Path.GetDirectoryName(new Uri(_siteCollectionContextHandlerAssembly.CodeBase).LocalPath)
            _pnpAssembly = Assembly.LoadFrom(System.IO.Path.Combine(pnpCoreAssemblyFolderPath, "OfficeDevPnP.Core.dll"));
            _factory = factory;
            _clientExecutionFolderPath = clientExecutionFolderPath;
            _clientCodeBaseFolderPath = clientCodeBaseFolderPath;
            _pnpCoreAssemblyFullName = pnpCoreAssemblyFullName;
            _pnpCoreAssemblyFolderPath = pnpCoreAssemblyFolderPath;
            _pnpCoreDependenciesFolderPath = pnpCoreDependenciesFolderPath;
            _dmfFolderPath = dmfFolderPath;
            _dmfExtensionFolderPath = dmfExtensionFolderPath;
            _dmfExecutingAssemblyFolderPath = dmfExecutingAssemblyFolderPath;
            _dmfAppDomainFriendlyName = dmfAppDomainFriendlyName;

            // This is the probe order for assembly resolution: client execution, client code base,
            // PnP Core, PnP dependencies, then the DMF executing, extension and base folders. The
            // first folder that contains the file wins.
            _directories = new[] {
                _clientExecutionFolderPath, _clientCodeBaseFolderPath,
                _pnpCoreAssemblyFolderPath, _pnpCoreDependenciesFolderPath,
                _dmfExecutingAssemblyFolderPath, _dmfExtensionFolderPath, _dmfFolderPath };

            // The handler is registered after _directories is filled, because the handler reads
            // it. The subscription is on the current app domain, so each constructed operation
            // adds its own handler.
            AppDomain.CurrentDomain.AssemblyResolve
                += new ResolveEventHandler(CurrentDomain_AssemblyResolve);
        }

        protected Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            // This resolves RallaVik, SharePoint and WIX assemblies in pnp new app domain relative directories!
            var assemblyName = new AssemblyName(args.Name);
            foreach (var directory in _directories)
            {
                if (!string.IsNullOrWhiteSpace(directory))
                {
                    var requestedPath = System.IO.Path.Combine(directory, assemblyName.Name + ".dll");
                    if (System.IO.File.Exists(requestedPath))
                    {
                        return Assembly.LoadFrom(requestedPath);
                    }
                }  
            }

            return null;
        }

        /// <summary>
        /// Always throws. It throws AssemblyLoadException, without the exception dump, when the
        /// exception or its direct inner one is a ReflectionTypeLoadException. Otherwise it throws
        /// ApplicationException ending with the full exception text.
        /// </summary>
        protected void Throw_CrossAppDomain_Exception(Exception ex, StringBuilder sb)
        {
            var exLoader = AddLoaderExceptions(ex, sb);
            var innerExLoader = false;

            if (ex.InnerException != null)
            {
                innerExLoader = AddLoaderExceptions(ex.InnerException, sb);
            }

            sb.AppendLine("Assembly Resolve Parameters");

            sb.AppendLine("pnpCoreAssemblyFullName='" + _pnpCoreAssemblyFullName + "'");
            sb.AppendLine("pnpCoreAssemblyFolderPath='" + _pnpCoreAssemblyFolderPath + "'");
            sb.AppendLine("pnpCoreDependenciesFolderPath='" + _pnpCoreDependenciesFolderPath + "'");
            sb.AppendLine("dmfFolderPath='" + _dmfFolderPath + "'");
            sb.AppendLine("dmfExtensionFolderPath='" + _dmfExtensionFolderPath + "'");
            sb.AppendLine("dmfExecutingAssemblyFolderPath='" + _dmfExecutingAssemblyFolderPath + "'");
            sb.AppendLine("dmfAppDomainFriendlyName='" + _dmfAppDomainFriendlyName + "'");
            sb.AppendLine("clientExecutionFolderPath='" + _clientExecutionFolderPath + "'");
            sb.AppendLine("clientCodeBaseFolderPath='" + _clientCodeBaseFolderPath + "'");

            if (exLoader || innerExLoader)
            {
                throw new AssemblyLoadException(sb.ToString());
            }

            sb.Append(string.Format("Exception={0}", ex));
            throw new ApplicationException(sb.ToString());
        }

        /// <summary>
        /// Walks the inner chain recursively and stops at the first inner exception that is missing
        /// or has a blank message. An XmlSchemaValidationException anywhere along the chain throws
        /// AssemblyLoadException immediately, and the builder's content is dropped.
        /// </summary>
        protected void AddInnerException(Exception ex, StringBuilder sb)
        {
            if (ex.InnerException != null && !string.IsNullOrWhiteSpace(ex.InnerException.Message))
            {

                if (ex.InnerException is XmlSchemaValidationException xmlEx)
                {
                    throw new AssemblyLoadException("The XML is invalid.\n" + xmlEx.Message);
                }

                sb.AppendLine("Inner Exception: " + ex.InnerException.Message + " ");
                AddInnerException(ex.InnerException, sb);
            }
        }

        /// <summary>
        /// Lists each loader exception message numbered from 1. It returns true whenever the
        /// exception is a ReflectionTypeLoadException, even if its list is empty.
        /// </summary>
        private bool AddLoaderExceptions(Exception ex, StringBuilder sb)
        {
            var reflectionLoaderEx = ex as ReflectionTypeLoadException;
            if (reflectionLoaderEx != null)
            {
                var loaderExceptions = reflectionLoaderEx.LoaderExceptions;

                for (int loaderIndex = 0; loaderIndex < loaderExceptions.Length; loaderIndex++)
                {
                    sb.AppendLine(string.Format("Assembly Loading Exception {0}", loaderIndex + 1));
                    sb.AppendLine(loaderExceptions[loaderIndex].Message);
                }

                return true;
            }

            return false;
        }
    }
}
