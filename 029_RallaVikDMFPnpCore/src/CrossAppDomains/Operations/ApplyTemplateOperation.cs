/*
 * Applies a PnP provisioning template file to a SharePoint web, reaching every PnP Core type
 * through reflection on the assembly that OperationBase loads. The constructor turns a
 * semicolon-separated string of integers into an ordered handler list. Execute then loads the
 * template once and builds one applying-information object. Inside a single client context it
 * calls the apply extension method once per list entry, changing only the HandlersToProcess value
 * between calls. Failures are rethrown through ThrowSerialisableException, which adds the
 * operation's parameters and the base class's resolve settings to the message and never returns
 * normally.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;
using RallaVik.DMF.PnpCore.Helpers;
using Microsoft.SharePoint.Client;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.PnpCore.CrossAppDomains.Operations
{
    internal class ApplyTemplateOperation : OperationBase
    {
        private readonly string _fullWebUrl;
        private readonly string _templateFilePath;
        /// <summary>
        /// The raw form is kept alongside the parsed list so that error messages can quote exactly
        /// what was passed in.
        /// </summary>
        private readonly string _sequenceOfHandlersToProcessString;
        private readonly List<Int32> _sequenceOfHandlersToProcess;


        // apply any number of ProvisioningTemplateApplyingInformation.HandlersToProcess as a 
        // sequence of enumeration bitmasks/levels applyToWeb.ApplyProvisioningTemplate()

        private static string _message;
        private static int _progress;
        private static int _total;

        /// <summary>
        /// Stores the latest message and counts in static fields, so every instance in this app
        /// domain sees only the values from the most recent call.
        /// </summary>
        public static void Progress(string message, int progress, int total)
        {
            _message = message;
            _progress = progress;
            _total = total;
        }

        public ApplyTemplateOperation(
            IClientContextFactory clientContextFactory,
            string pnpCoreAssemblyFullName,
            string pnpCoreAssemblyFolderPath,
            string pnpCoreDependenciesFolderPath,
            string dmfFolderPath,
            string dmfExtensionFolderPath,
            string dmfExecutingAssemblyFolderPath,
            string dmfAppDomainFriendlyName,
            string clientExecutionFolderPath,
            string clientCodeBaseFolderPath,
            string fullWebUrl,
            string templateFilePath,
            string sequenceOfHandlersToProcessString)
                : base(
                      clientContextFactory,
                      pnpCoreAssemblyFullName,
                      pnpCoreAssemblyFolderPath,
                      pnpCoreDependenciesFolderPath,
                    dmfFolderPath,
                    dmfExtensionFolderPath,
                    dmfExecutingAssemblyFolderPath,
                    dmfAppDomainFriendlyName,
                      clientExecutionFolderPath,
                      clientCodeBaseFolderPath
                      )
        {
            _fullWebUrl = fullWebUrl;
            _templateFilePath = templateFilePath;
            _sequenceOfHandlersToProcessString = sequenceOfHandlersToProcessString;

            // The URL, path and raw string are assigned above before parsing, so the error message
            // built on a parse failure can still report them. Any failure here ends construction
            // with an exception.
            try
            {
                _sequenceOfHandlersToProcess = DeserialiseSequenceOfHandlersToProcess(
                    _sequenceOfHandlersToProcessString);
            }
            catch (Exception ex)
            {
                ThrowSerialisableException("ApplyTemplateOperation Constructor", ex);
            }
        }
        /// <summary>
        /// Returns true only when every pass succeeds; any failure leaves through an exception
        /// instead of a false result. Passes already applied before a failing one are not undone
        /// here.
        /// </summary>
        public bool Execute()
        {
            try
            {
                // The provider is rooted at the template's folder and later asked for the bare
                // file name, so a path such as C:\t\site.xml splits into C:\t and site.xml.
                string templateDirectory = Path.GetDirectoryName(_templateFilePath);

                string templateProviderFullName = "OfficeDevPnP.Core.Framework.Provisioning.Providers.Xml.XMLFileSystemTemplateProvider";


                // Looks up a constructor with two parameters; it is invoked with the template
                // directory and an empty string.
                var templateProviderCtor = ReflectionHelper.GetConstructor(_pnpAssembly, templateProviderFullName, 2);

                if (templateProviderCtor == null)
                {
                    throw new ApplicationException("Unable to resolve the " + templateProviderFullName + " constructor" );
                }

                var provider = templateProviderCtor.Invoke(
                                new object[] {
                                        templateDirectory,
                                        string.Empty
                });

                string fileName = Path.GetFileName(_templateFilePath);
             
                Type pnpTemplateProviderType = _pnpAssembly.GetType(templateProviderFullName);

                if (pnpTemplateProviderType == null)
                {
                    throw new ApplicationException("Unable to resolve type " + templateProviderFullName);
                }

                string methodName = "GetTemplate";

                // GetTemplate is resolved by exact signature, a single string parameter, so
                // overloads that take other arguments are not matched.
                MethodInfo methodInfo = pnpTemplateProviderType.GetMethod(
                                                methodName, 
                                                new Type[] { typeof(string) } 
                                                );

                if (methodInfo == null)
                {
                    throw new ApplicationException("Unable to resolve the " + methodName + " extension method");
                }

                // The template object is read once here and reused for every handler pass below.
                object webProvisioningMessage =  methodInfo.Invoke(provider, new object[] { fileName });


                // The delivery/invoke parts requires HandlersToProcess
                string applyingInformationTypeFullName = "OfficeDevPnP.Core.Framework.Provisioning.ObjectHandlers.ProvisioningTemplateApplyingInformation";


                var applyingInformationCtor = ReflectionHelper.GetConstructor(_pnpAssembly, applyingInformationTypeFullName, 0);

                if (applyingInformationCtor == null)
                {
                    throw new ApplicationException("Unable to resolve the " + applyingInformationTypeFullName + " constructor");
                }

                // A single applying-information instance is shared by all passes; only its
                // HandlersToProcess property is rewritten each time.
                object applyingInformation = applyingInformationCtor.Invoke(new object[] {});

                Type pnpApplyingInformationType = _pnpAssembly.GetType(applyingInformationTypeFullName);

                string extensionMethodName = "ApplyProvisioningTemplate";

                // Resolved by name and a parameter count of three, which matches the web, template
                // and applying-information arguments passed in the loop.
                MethodInfo applyProvisioningTemplateExtensionMethod = ReflectionHelper.GetExtensionMethod(
                                                _pnpAssembly, 
                                                extensionMethodName, 
                                                3);

                if (applyProvisioningTemplateExtensionMethod == null)
                {
                    throw new ApplicationException("Unable to resolve the " + extensionMethodName + " extension method");
                }


                // One client context serves the whole sequence and is disposed once the loop ends
                // or throws.
                using (ClientContext context = _factory.CreateClient(_fullWebUrl))
                {
                    // The order follows the parsed list, so "1;8" applies handler value 1 first
                    // and then 8, each against the same template. The list always has at least one
                    // entry, because the parser rejects an empty string.
                    foreach (Int32 handlersToProcess in _sequenceOfHandlersToProcess)
                    {
                        pnpApplyingInformationType.GetProperty("HandlersToProcess").SetValue(applyingInformation, handlersToProcess);

                        object[] invokeArgs = { 
                            context.Web,
                            webProvisioningMessage,
                            applyingInformation
                        };

                        // The target is null because this is a static extension method, so the web
                        // is passed as the first argument.
                        applyProvisioningTemplateExtensionMethod.Invoke(null, invokeArgs);
                    }
                }
            }
            catch (Exception ex)
            {
                // Reflection wraps errors from the invoked PnP method in
                // TargetInvocationException. The inner exception carries the real cause and is
                // reported instead of the wrapper.
                var invocationException = ex as TargetInvocationException;
                if (invocationException != null && invocationException.InnerException != null)
                {
                    var serverException = invocationException.InnerException as ServerException;
                    if (serverException != null && !String.IsNullOrWhiteSpace(serverException.Message))
                    {
                        // A server error whose text contains the field id quoted in the thrown
                        // message becomes a dedicated AssemblyLoadException. That exception
                        // explains the field configuration problem and keeps the server text.
                        if (serverException.Message.IndexOf("ae3e2a36-125d-45d3-9051-744b513536a6", StringComparison.OrdinalIgnoreCase) >= 0)
                        {
                            throw new AssemblyLoadException("ApplyTemplate Execution failed because the built-in '_dlc_DocId' ae3e2a36-125d-45d3-9051-744b513536a6 field is not configured correctly in the site collection. " + serverException.Message);
                        }
                    }
                    // ThrowSerialisableException always throws, so the outer call below is reached
                    // only when there is no usable inner exception.
                    ThrowSerialisableException("ApplyTemplate Execution", invocationException.InnerException);
                }
                ThrowSerialisableException("ApplyTemplate Execution", ex);
            }

            return true;
        }

        /// <summary>
        /// Splits on ';' and parses each token as Int32, keeping order and duplicates, so "1;8;8"
        /// gives [1, 8, 8]. An empty string yields one empty token and fails, and so does a
        /// trailing ';', so "1;" throws. Int32.TryParse uses its default integer style here, so
        /// surrounding whitespace and a leading sign are accepted.
        /// </summary>
        private List<Int32> DeserialiseSequenceOfHandlersToProcess(string sequenceOfHandlersToProcessString)
        {
            var sequenceOfHandlersToProcess = new List<Int32>();

            var enumTokensToProcess = sequenceOfHandlersToProcessString.Split(new[] { ';' });

            foreach (var enumTokenToProcess in enumTokensToProcess)
            {
                var foundEnumResult = Int32.TryParse(enumTokenToProcess, out var foundEnum);

                if (!foundEnumResult)
                {
                    throw new ApplicationException(
                        "Failed to deserialise HandlersToProcess, invalid token '" + enumTokenToProcess + "'");
                }

                sequenceOfHandlersToProcess.Add(foundEnum);
            }

            return sequenceOfHandlersToProcess;
        }

        /// <summary>
        /// The message starts with a header holding the source and message, then each non-blank
        /// inner message in turn, then the three parameters. Throw_CrossAppDomain_Exception then
        /// appends the resolve settings and throws, so this method never returns normally.
        /// </summary>
        private void ThrowSerialisableException(string source, Exception ex)
        {
            var sb = new StringBuilder();

            sb.AppendLine("OfficeDevPnPCore " + source + " error. " + ex.Message + " ");
            AddInnerException(ex, sb);

            sb.AppendLine("Method Parameters: fullWebUrl='" + _fullWebUrl + "', templateFilePath='" + _templateFilePath + "', handlersToProcess='" + _sequenceOfHandlersToProcessString + "'.");

            Throw_CrossAppDomain_Exception(ex, sb);
        }
    }
}
