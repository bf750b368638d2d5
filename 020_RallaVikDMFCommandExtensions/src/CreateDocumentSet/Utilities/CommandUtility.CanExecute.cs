using System;
using System.Linq;
using System.Windows;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.Configurations;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.CreateDocSet;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Utilities;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.Utilities
{
    internal static partial class CommandUtility
    {
        /// <summary>The content type id every document set content type starts with.</summary>
        private const string DocumentSetContentTypeId = "0x0120D520";

        private static readonly string[] s_configurationFiles = { @"Extensions\CreateNewDocSet\DefaultConfiguration.xml", @"Extensions\CreateNewDocSet\DocSetWithFoldersConfiguration.xml" };

        private static DefaultConfiguration s_configuration;

        private static DefaultConfiguration Configuration => s_configuration ?? (s_configuration = Serializer.LoadFromXml<DefaultConfiguration>());

        /// <summary>
        /// Passes when the source is a tree with a selected item that has a path. Only the executed handler
        /// (isCanExecute false) logs why it does not pass.
        /// </summary>
        internal static bool ValidateCanExecute(RoutedEventArgs args, out IDMFTreeView treeView, out IDMFTreeViewItem selectedItem, bool isCanExecute)
        {
            treeView = args.Source as IDMFTreeView;
            selectedItem = treeView?.SelectedItem;
            if (string.IsNullOrWhiteSpace(selectedItem?.Path))
            {
                if (!isCanExecute)
                    Logging.LogInformation("No tree item with a path is selected.");
                return false;
            }

            return true;
        }

        /// <summary>Drops the loaded configuration and folder structure when their files changed, so both are read again.</summary>
        internal static void EnsureUpdatedConfig()
        {
            if (DMFConfigurationUtility.IsConfigUpdated(s_configurationFiles))
            {
                s_configuration = null;
                FoldersBuilder.Reset();
            }
        }

        /// <summary>
        /// The first site entry whose Site prefixes the URL, else the first blank one; with none the defaults
        /// of DocSetBuilder apply and no numbering list is looked for.
        /// </summary>
        internal static SiteConfiguration GetSiteConfiguration(string url)
        {
            var sites = Configuration?.SiteConfiguration ?? Enumerable.Empty<SiteConfiguration>().ToList();
            return sites.FirstOrDefault(s => !string.IsNullOrWhiteSpace(s?.Site) && url.StartsWith(s.Site, StringComparison.OrdinalIgnoreCase))
                   ?? sites.FirstOrDefault(s => s != null && string.IsNullOrWhiteSpace(s.Site))
                   ?? new SiteConfiguration();
        }

        /// <summary>
        /// True when the item's library has the configured document set content type (any document set
        /// content type when none is configured) and no folder of that name is in the item yet; inside a
        /// folder only when CreateDocSetInFolder is set. Any failure counts as false.
        /// </summary>
        internal static bool CanExecute(IDMFTreeViewItem selectedItem, string docSetName, out ContentTypeId contentTypeId)
        {
            contentTypeId = null;
            try
            {
                var library = selectedItem;
                while (library != null && library.BaseItemType != TreeItemTypes.Library)
                    library = library.Parent;
                if (library == null || selectedItem.BaseItemType == TreeItemTypes.Folder && !RegistryUtility.UseCreateDocSetInFolder)
                    return false;

                var contentTypeName = GetSiteConfiguration(selectedItem.Path).DocSetContentType;
                using (var context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(selectedItem.WebUrl)))
                {
                    var contentTypes = context.Web.GetList(library.Path).ContentTypes;
                    var folders = context.Web.GetFolderByServerRelativeUrl(DMFUrlUtility.GetServerRelativeUrl(selectedItem.Path)).Folders;
                    context.Load(contentTypes);
                    context.Load(folders);
                    context.ExecuteQuery();
                    contentTypeId = contentTypes.FirstOrDefault(ct => contentTypeName == null
                        ? ct.StringId.StartsWith(DocumentSetContentTypeId, StringComparison.OrdinalIgnoreCase)
                        : ct.Name == contentTypeName)?.Id;
                    return contentTypeId != null && !folders.Any(f => f.Name.Equals(docSetName, StringComparison.OrdinalIgnoreCase));
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return false;
            }
        }
    }
}
