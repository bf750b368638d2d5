/*
 * Adds an "Update Library" command for library nodes in the tree. Availability is cached per web
 * URL and also depends on UpdateCommandUtility.CommandEnabled. When run, the handler checks the
 * selection and configuration, then loads the update configuration for the site collection, the
 * library definitions store and the library's existing view names. UpdateLibraryView builds the
 * dialog from those. A dialog result of true removes the list from caches and refreshes the node;
 * earlier failures log, show a message and stop.
 */
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.Utilities;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.Utilities;
using RallaVik.DMF.CommandExtensions.NewLibrary.View;
using RallaVik.DMF.CommandExtensions.NewLibrary.ViewModel;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Cache;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Input;
using Application = System.Windows.Application;
using FilePaths = RallaVik.DMF.CommandExtensions.NewLibrary.Utilities.FilePaths;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.TreeCommands
{
    [DMFExtension(typeof(IExternalTreeCommandDefinition), Name = "Update Library",
        RequiresLicence = true, ConfigurationFiles = new string[] { "Extensions\\CreateNewLibrary\\UpdateLibraryConfiguration.xml",
        "Extensions\\CreateNewLibrary\\NewLibraries.xml" }, Version = "1.0.0.0")]
    public class UpdateLibraryCommand : DMFRoutedUICommand, IExternalTreeCommand
    {
        // Only the update configuration file goes to the availability and configuration checks.
        private static readonly string[] s_cachedConfigurationFiles = new[] { "Extensions\\CreateNewLibrary\\UpdateLibraryConfiguration.xml" };
        private static readonly DMFCache s_canExecuteCache = new DMFCache();

        public Image Icon { get; }
        protected override DMFCache CanExecuteCache => s_canExecuteCache;
        public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;
        // Unlike the create command, this one is offered only on library nodes.
        public TreeItemTypes SupportedItemTypes => TreeItemTypes.Library;
        public BasePermissions RequiredPermissions => BasePermissions.ManageLists;
        public bool ExplicitlyDisabled => false;
        public IExternalTreeCommand Command => this;
        public System.Windows.Input.CanExecuteRoutedEventHandler CommandCanExecute => new CanExecuteRoutedEventHandler(OnCommandCanExecute);
        public System.Windows.Input.ExecutedRoutedEventHandler CommandExecuted => new ExecutedRoutedEventHandler(OnCommandExecuted);
        public string InsertBefore => "CreateLibrary";
        public string InsertAt => null;
        public InsertPosition InsertPosition => InsertPosition.Before;
        public IEnumerable<IExternalTreeCommandDefinition> Children => Enumerable.Empty<IExternalTreeCommandDefinition>();
        public string InsertParent => null;

        public UpdateLibraryCommand() : base(UpdateCommandUtility.MenuLabel, nameof(UpdateLibraryCommand), typeof(UpdateLibraryCommand))
        {
            Icon = CommonCommandUtility.GetDpiAwareIcon("NewLibrary/Images", "CreateDocumentLibrary.png", "CreateDocumentLibrary@2x.png",
                "CreateDocumentLibrary@3x.png", "CreateDocumentLibrary@4x.png");
        }

        string IDMFCommand.Name => Name;
        string IDMFCommand.Text { get => Text; set => Text = value; }
        InputGestureCollection IDMFCommand.InputGestures => InputGestures;

        private void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            try
            {
                if (!(args.Source is IDMFTreeView treeView) || treeView.SelectedItem?.Path == null)
                {
                    args.CanExecute = false;
                    return;
                }

                // The cache key is the item's web URL rather than its path, so every library in
                // the same web shares one cached answer.
                string webUrl = treeView.SelectedItem.WebUrl;

                // Because of the short-circuit &&, CommandEnabled is read only when the
                // configuration check passes; the combined result is what gets cached.
                args.CanExecute = CanExecuteWithCache(webUrl,
                    () => UpdateCommandUtility.CanExecute(webUrl, s_cachedConfigurationFiles) && UpdateCommandUtility.CommandEnabled, null);
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        // Synchronous and static, since nothing here is awaited and no instance state is used.
        private static void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            if (!(args.Source is IDMFTreeView treeView))
            {
                Logging.LogError($"Source was not of type {nameof(IDMFTreeView)}.");
                return;
            }

            IDMFTreeViewItem item = treeView.SelectedItem;
            if (item == null)
            {
                Logging.LogInformation("No selected item.");
                return;
            }

            if (item.Path == null)
            {
                Logging.LogInformation("No selected item path.");
                return;
            }
            // Returns without showing any message of its own when the configuration check fails.
            if (!UpdateCommandUtility.HasConfiguration(s_cachedConfigurationFiles, false))
            {
                return;
            }
            try
            {
                // Always resolves the site collection through a REST request on the library's web
                // URL, because a library node is never a site collection.
                string siteCollectionUrl = RestRequests.GetSiteCollectionUrl(treeView.SelectedItem.WebUrl);

                UpdateLibraryConfiguration updateLibraryConfiguration = UpdateCommandUtility.GetLibraryConfiguration(siteCollectionUrl);
                // A missing update configuration for the site collection is logged as information
                // and the user is warned.
                if (updateLibraryConfiguration == null)
                {
                    string message = $"{Application.Current.Resources["_DMF_MissingLibraryConfigurationForSiteCollection"]} '{siteCollectionUrl}'.";
                    Logging.LogInformation(message);
                    MessageBox.Show(message, UpdateCommandUtility.MenuLabel, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                // The library definitions store is loaded on each run; a null result means the
                // file could not be read, and the user is told which path failed.
                Libraries libraryDefinitions = Serializer.DeserialiseFile<Libraries>(FilePaths.NewLibrariesStorePath, true);
                if (libraryDefinitions == null)
                {
                    string failedToLoadFileMessage = string.Format(Application.Current.Resources["_DMF_FailedToLoadFile"].ToString(), FilePaths.NewLibrariesStorePath);
                    Logging.LogInformation(failedToLoadFileMessage);
                    MessageBox.Show(failedToLoadFileMessage, CreateCommandUtility.MenuLabel, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                // Existing view names are fetched by web URL and library name; on failure the log
                // gets the details and the user sees only the generic error.
                if (!UpdateCommandUtility.TryGetLibraryViews(item.WebUrl, item.Name, out List<string> libraryViews))
                {
                    Logging.LogInformation($"Failed to load the views for the library named '{item.Name}' in the web '{item.WebUrl}'.");
                    MessageBox.Show(Application.Current.Resources["_DMF__GenericError"].ToString(), CreateCommandUtility.MenuLabel, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                // Only an explicit true from the dialog counts as success; null or false leaves
                // caches and the tree untouched.
                if (UpdateLibraryView(item, updateLibraryConfiguration, libraryDefinitions, libraryViews).ShowDialog() ?? false)
                {
                    // Cached data for this list is removed before the node is refreshed, so the
                    // refresh can reflect the updated library.
                    CommandUtility.RemoveListFromCaches(item.Path);
                    treeView.RefreshSelectedItem();
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                MessageBox.Show(Application.Current.Resources["_DMF__GenericError"].ToString(), CreateCommandUtility.MenuLabel, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        // Builds, but does not show, the update dialog, passing it the library identity,
        // configuration labels, definitions and existing views.
        private static UpdateLibraryView UpdateLibraryView(IDMFTreeViewItem item, UpdateLibraryConfiguration updateLibraryConfiguration, Libraries libraryDefinitions, List<string> libraryViews)
        {
            UpdateLibraryView updateLibraryView = new UpdateLibraryView();

            WindowUtility.SetProcessMainWindowOwner(updateLibraryView);

            // Only the library URL is trimmed of trailing slashes; the web URL is passed as the
            // item reports it.
            updateLibraryView.ulvm.LibraryUrl = item.Path.TrimEnd('/');
            updateLibraryView.ulvm.WebUrl = item.WebUrl;
            updateLibraryView.ulvm.LibraryName = item.Name;

            updateLibraryView.ulvm.ViewTitle = UpdateCommandUtility.MenuLabel;
            updateLibraryView.ulvm.LibraryTypeLabel = updateLibraryConfiguration.TypeLabel;


            // The whole library definition collection is handed over, not just the entries that
            // match the configured update types.
            updateLibraryView.ulvm.LibraryDefinitions = libraryDefinitions.LibraryCollection;
            updateLibraryView.ulvm.ExistingLibraryViews = libraryViews;

            ObservableCollection<LibraryOption> libraryOptions = new ObservableCollection<LibraryOption>();
            // Update options carry only Name and Label, with no folder structures, numbering or
            // extended property.
            foreach (var updateLibraryType in updateLibraryConfiguration.UpdateLibraryTypes)
            {
                libraryOptions.Add(new LibraryOption
                {
                    Name = updateLibraryType.Name,
                    Label = updateLibraryType.Label
                });
            }

            updateLibraryView.ulvm.LibraryOptions = libraryOptions;
            // The first option is preselected whenever any exist, unlike the create command, which
            // preselects only when exactly one exists; an empty configuration gives -1.
            updateLibraryView.ulvm.SelectedLibraryOptionIndex = libraryOptions.Any() ? 0 : -1;
            return updateLibraryView;
        }
    }
}
