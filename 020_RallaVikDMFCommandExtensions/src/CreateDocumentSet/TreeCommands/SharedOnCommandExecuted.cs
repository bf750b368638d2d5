using System.Threading.Tasks;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.CreateDocSet;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.Utilities;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Utilities;
using DocumentSet = Microsoft.SharePoint.Client.DocumentSet.DocumentSet;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.TreeCommands
{
    internal static class SharedOnCommandExecuted
    {
        /// <summary>
        /// Creates the document set named docSetName in the selected library or folder, then lets DocSetBuilder
        /// number it from the site's numbering list (when one is configured) and build the folders of the menu
        /// entry displayText in it; the tree node is refreshed afterwards.
        /// </summary>
        internal static async Task CreateDocumentSetWithFoldersAsync(IDMFTreeView treeView, IDMFTreeViewItem treeViewItem, string docSetName, string displayText)
        {
            ContentTypeId contentTypeId = null;
            if (!await Task.Run(() => CommandUtility.CanExecute(treeViewItem, docSetName, out contentTypeId)))
            {
                Logging.LogInformation($"{displayText}: no document set {docSetName} can be created in {treeViewItem.Path}.");
                return;
            }

            using (var context = await AuthenticationManager.GetAuthenticatedContextAsync(treeViewItem.WebUrl))
            {
                var parentFolder = context.Web.GetFolderByServerRelativeUrl(DMFUrlUtility.GetServerRelativeUrl(treeViewItem.Path));
                DocumentSet.Create(context, parentFolder, docSetName, contentTypeId);
                await context.ExecuteQueryAsync();
            }

            var configuration = CommandUtility.GetSiteConfiguration(treeViewItem.Path);
            var (found, numberingListWebUrl, _) = await CommonCommandUtility.TryGetNumberingList(treeViewItem, configuration.ListUrl, configuration.ListDisplayName);
            await new DocSetBuilder(treeViewItem.WebUrl, docSetName, configuration, configuration, found ? numberingListWebUrl : null)
                .CreateWithFoldersAsync(treeViewItem.Path, displayText);
            treeView.RefreshSelectedItem();
        }
    }
}
