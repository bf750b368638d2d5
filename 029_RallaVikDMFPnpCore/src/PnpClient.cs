/*
 * Applies and exports PnP templates by creating a PnpLoader for each target URL from settings
 * fixed at construction and disposing it after use. The ApplyTemplate overloads wrap one template
 * file and one handler flags value into a single-URL definition list for ApplyTemplates.
 * PackageProcessor.ExecuteTemplate calls the overload with explicit flags and reads Version for
 * its diagnostics and contexts.
 */
using RallaVik.DMF.PnpCore.CrossAppDomains;
using RallaVik.DMF.PnpCore.CrossAppDomains.Models;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.Solutions.Provisioning.Interfaces;
using System.Collections.Generic;

namespace RallaVik.DMF.PnpCore
{
    public class PnpClient
    {
        public readonly string Version;
        private readonly string _extensionSubfolderPath;
        private readonly bool _standalone;
        private readonly string _clientExecutionFolderPath;
        private readonly string _clientCodeBaseFolderPath;
        private readonly string _sourceFolderPath;
        private readonly IClientContextFactory _factory;

        public PnpClient(string version, string extensionSubfolderPath, bool standalone, string clientExecutionFolderPath, string clientCodeBaseFolderPath, string sourceFolderPath, IClientContextFactory factory)
        {
            this.Version = version;
            this._extensionSubfolderPath = extensionSubfolderPath;
            this._standalone = standalone;
            this._clientExecutionFolderPath = clientExecutionFolderPath;
            this._clientCodeBaseFolderPath = clientCodeBaseFolderPath;
            this._sourceFolderPath = sourceFolderPath;
            this._factory = factory;
        }

        public void ApplyTemplate(string fullWebUrl, string templateFilePath)
        {
            // The handler flags are combined with bitwise OR and cast to int, because
            // TemplateDefinition takes a list of int values.
            var defaultHandlersToProcess = Handlers.Features |
                                           Handlers.Fields |
                                           Handlers.Lists |
                                           Handlers.TermGroups |
                                           Handlers.ContentTypes;

            var templateDefinition = new TemplateDefinition(templateFilePath, new List<int>() { (int)defaultHandlersToProcess });

            ApplyTemplates(new List<ApplyTemplateDefinition>()
            {
                new ApplyTemplateDefinition(fullWebUrl, new List<TemplateDefinition>() { templateDefinition })
            });
        }

        public void ApplyTemplate(string fullWebUrl, string templateFilePath, int defaultHandlersToProcess)
        {
            var templateDefinition = new TemplateDefinition(templateFilePath, new List<int>() { defaultHandlersToProcess });

            ApplyTemplates(new List<ApplyTemplateDefinition>()
            {
                new ApplyTemplateDefinition(fullWebUrl, new List<TemplateDefinition>() { templateDefinition })
            });
        }

        /// <summary>
        /// Each definition gets its own loader for its URL, disposed once that URL's templates are
        /// applied. A URL listed twice in applyTemplateDefinitions is therefore served by two
        /// separate loaders.
        /// </summary>
        public void ApplyTemplates(List<ApplyTemplateDefinition> applyTemplateDefinitions)
        {
            foreach (var eachLoader in applyTemplateDefinitions)
            {
                using (var pnpLoader = new PnpLoader(this.Version, _extensionSubfolderPath, eachLoader.FullWebUrl, _standalone, _clientExecutionFolderPath, _clientCodeBaseFolderPath, _sourceFolderPath, this._factory))
                {
                    foreach (TemplateDefinition templateDefinition in eachLoader.TemplateDefinitions)
                    {
                        // Only the current template definition is passed, so each template is
                        // applied once.
                        pnpLoader.ApplyTemplate(new ApplyTemplateDefinition(eachLoader.FullWebUrl, new List<TemplateDefinition>() { templateDefinition }));
                    }
                }
            }
        }

        /// <summary>
        /// Uses a single loader built for the definition's URL and disposes it once GetTemplate
        /// returns.
        /// </summary>
        public void GetTemplate(ExportTemplateDefinition exportTemplateDefinition)
        {
            using (var pnpLoader = new PnpLoader(this.Version, this._extensionSubfolderPath, exportTemplateDefinition.FullWebUrl, this._standalone, this._clientExecutionFolderPath, _clientCodeBaseFolderPath, this._sourceFolderPath, this._factory))
            {
                pnpLoader.GetTemplate(exportTemplateDefinition);
            }
        }
    }
}
