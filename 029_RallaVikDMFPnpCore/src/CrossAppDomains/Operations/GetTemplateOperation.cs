/*
 * Runs in the PnP Core AppDomain and exports a site's provisioning template to an XML file by
 * reflection on the inherited PnP Core assembly. Execute opens a client context for the full web
 * URL and builds creation information limited to the requested handlers. It then calls the
 * GetProvisioningTemplate extension method and saves the result through an XML file-system
 * provider. Each constructor or method is resolved by name first, and a missing one stops the
 * export with an ApplicationException. Any failure is rewritten into one message that includes the
 * export settings and is passed to the inherited cross-domain exception helper.
 */
using System;
using System.Reflection;
using System.Text;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.PnpCore.CrossAppDomains.Operations
{
    /// <summary>
    /// Encapsulates the action of getting a template.
    /// </summary>
    // ReSharper disable once VirtualMemberCallInConstructor
    internal class GetTemplateOperation : OperationBase
    {
        private readonly string _fullWebUrl;
        /// <summary>
        /// Only reported in error text; the XML file is written through the provider built on
        /// _exportFilesDirectory.
        /// </summary>
        private readonly string _exportDirectory;
        private readonly string _exportFilesDirectory;
        /// <summary>
        /// Used only in the output file name and in the error message.
        /// </summary>
        private readonly string _exportDateTimeString;
        /// <summary>
        /// Set as-is on HandlersToProcess and also placed in the output file name.
        /// </summary>
        private readonly int _handlersToProcess;

        /// <summary>
        /// These are static, so all instances in this AppDomain share them, and each Progress call
        /// replaces all three values together.
        /// </summary>
        private static string _message;
        private static int _progress;
        private static int _total;

        /// <summary>
        /// Entered by target extensions to report progress in provisioning.
        /// </summary>
        /// <param name="message">The user facing message.</param>
        /// <param name="progress">The progress value.</param>
        /// <param name="total">The expected total progress value.</param>
        // ReSharper disable UnusedMember.Local
        // ReSharper disable once UnusedMember.Global
        public static void Progress(string message, int progress, int total)
        {
            _message = message;
            _progress = progress;
            _total = total;
        }

        /// <summary>
        /// Initialises the remote app domain operation to execute the configured template with PnP Core.
        /// </summary>
        public GetTemplateOperation(IClientContextFactory clientContextFactory, string pnpCoreAssemblyFullName,
            string pnpCoreAssemblyFolderPath, string pnpCoreDependenciesFolderPath, string dmfFolderPath, string dmfExtensionFolderPath,
            string dmfExecutingAssemblyFolderPath, string dmfAppDomainFriendlyName,
            string clientExecutionFolderPath, string clientCodeBaseFolderPath, string fullWebUrl,
            string exportDirectory, string exportFilesDirectory, string exportDateTimeString, int handlersToProcess)
            : base(clientContextFactory, pnpCoreAssemblyFullName, pnpCoreAssemblyFolderPath, pnpCoreDependenciesFolderPath, dmfFolderPath,
                dmfExtensionFolderPath, dmfExecutingAssemblyFolderPath, dmfAppDomainFriendlyName, clientExecutionFolderPath,
                clientCodeBaseFolderPath)
        {
            this._fullWebUrl = fullWebUrl;
            this._exportDirectory = exportDirectory;
            this._exportFilesDirectory = exportFilesDirectory;
            this._exportDateTimeString = exportDateTimeString;
            this._handlersToProcess = handlersToProcess;
        }

        public bool Execute()
        {
            try
            {
                // The context is disposed when the export ends or fails, before the catch block
                // builds the error message.
                using (ClientContext context = _factory.CreateClient(this._fullWebUrl))
                {
                    #region Template Creation Information
                    // ReSharper disable once InconsistentNaming
                    const string ofType_ProvisioningTemplateCreationInformation = "OfficeDevPnP.Core.Framework.Provisioning.ObjectHandlers.ProvisioningTemplateCreationInformation";

                    // The count 1 matches the single Web argument passed when this constructor is
                    // invoked below.
                    ConstructorInfo creationInformationCtor =
                              ReflectionHelper.GetConstructor(this._pnpAssembly, ofType_ProvisioningTemplateCreationInformation, 1);

                    if (creationInformationCtor == null)
                    {
                        throw new ApplicationException(
                            $"Unable to resolve the {ofType_ProvisioningTemplateCreationInformation} constructor");
                    }

                    // ReSharper disable once PossibleNullReferenceException
                    object creationInformation = creationInformationCtor.Invoke(new object[] { context.Web });
                    // ReSharper disable once PossibleNullReferenceException
                    Type pnpCreationInformationType = this._pnpAssembly.GetType(ofType_ProvisioningTemplateCreationInformation);
                    #endregion

                    #region Get Provisioning Template
                    const string methodName_GetProvisioningTemplate = "GetProvisioningTemplate";
                    // A parameter count of 2 matches the static invoke below with (web,
                    // creationInformation), where the web is the extension's target.
                    MethodInfo getProvisioningTemplateExtensionMethod = ReflectionHelper.GetExtensionMethod(this._pnpAssembly, methodName_GetProvisioningTemplate, 2);

                    if (getProvisioningTemplateExtensionMethod == null)
                    {
                        throw new ApplicationException(
                    $"Unable to resolve the {methodName_GetProvisioningTemplate} extension method");
                    }
                    #endregion

                    #region File System Template Provider
                    const string ofType_XmlFileSystemtemplateProvider = "OfficeDevPnP.Core.Framework.Provisioning.Providers.Xml.XMLFileSystemTemplateProvider";

                    // The export files directory is passed as the first of the two constructor
                    // arguments.
                    ConstructorInfo templateProviderCtor =
                              ReflectionHelper.GetConstructor(this._pnpAssembly, ofType_XmlFileSystemtemplateProvider, 2);

                    if (templateProviderCtor == null)
                    {
                        throw new ApplicationException(
                            $"Unable to resolve the {ofType_XmlFileSystemtemplateProvider} constructor");
                    }

                    // ReSharper disable once PossibleNullReferenceException
                    object templateProvider = templateProviderCtor.Invoke(new object[] { this._exportFilesDirectory, string.Empty });

                    const string methodName_SaveAs = "SaveAs";
                    // Matching on this full signature selects the one SaveAs overload that takes a
                    // ProvisioningTemplate and a string file name.
                    const string methodSignature_SaveAs = "Void SaveAs(OfficeDevPnP.Core.Framework.Provisioning.Model.ProvisioningTemplate, System.String)";
                    MethodInfo saveAsMethod = ReflectionHelper.GetMethodBySignature(
                        this._pnpAssembly.GetType(ofType_XmlFileSystemtemplateProvider), methodName_SaveAs, true, 2, methodSignature_SaveAs);

                    if (saveAsMethod == null)
                    {
                        throw new ApplicationException($"Unable to resolve the {methodName_SaveAs} method");
                    }

                    #endregion

                    #region Configure Handlers and Get/Save Template
                    // This is set before GetProvisioningTemplate runs so the handler choice
                    // applies. If the property is missing, GetProperty returns null and this line
                    // throws, and the catch below rewrites the error.
                    pnpCreationInformationType.GetProperty("HandlersToProcess").SetValue(creationInformation, this._handlersToProcess);

                    object[] args = new object[] { context.Web, creationInformation };

                    // ReSharper disable once PossibleNullReferenceException
                    var template = getProvisioningTemplateExtensionMethod.Invoke(null, args);

                    // The file name joins the timestamp string and the handler value; for example,
                    // 'T1' and 5 give Export_PNP_T1_Handlers_5.xml.
                    saveAsMethod.Invoke(templateProvider, new[]
                    {
                        template, $"Export_PNP_{this._exportDateTimeString}_Handlers_{this._handlersToProcess}.xml"
                    });
                    #endregion
                }
            }
            catch (Exception ex)
            {
                // Builds one message from the error and this operation's settings and hands it to
                // the inherited cross-domain helper.
                ThrowSerialisableException("GetTemplate Execution", ex);
            }

            return true;
        }

        private void ThrowSerialisableException(string source, Exception ex)
        {
            StringBuilder sb = new StringBuilder();
            // For example, source 'GetTemplate Execution' and message 'M' give the line
            // 'OfficeDevPnPCore GetTemplate Execution error. M '.
            sb.AppendLine($"{"OfficeDevPnPCore " + source} error. {ex.Message} ");
            AddInnerException(ex, sb);
            // The parameter lines follow the error text so that the report shows which URL,
            // folders, timestamp and handlers were in use.
            sb.AppendLine($"Method Parameters: fullWebUrl='{this._fullWebUrl}', exportDirectory='{this._exportDirectory}', ");
            sb.AppendLine($"exportFilesDirectory='{this._exportFilesDirectory}', exportDateTimeString='{this._exportDateTimeString}', ");
            sb.AppendLine($"handlersToProcess='{this._handlersToProcess}'. ");

            Throw_CrossAppDomain_Exception(ex, sb);
        }
    }
}
