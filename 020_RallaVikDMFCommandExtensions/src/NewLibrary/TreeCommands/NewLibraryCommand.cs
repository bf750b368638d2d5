/*
 * Adds a "New Library" command to the tree's context menu for site collections and sites. The host
 * reads the definition properties to place it before "CreateLibrary" and asks OnCommandCanExecute
 * whether it applies. That check caches its per-URL result in a cache shared by every instance.
 * When run, OnCommandExecuted finds the site collection and loads and validates its library
 * configuration. It then optionally reads site property values and looks up the numbering list
 * before CreateNewLibraryView fills the dialog's view model. A dialog result of true refreshes the
 * selected tree node; any failure along the way logs, shows a warning and stops.
 */
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.ViewModel;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Cache;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Input;
using Application = System.Windows.Application;
using View = RallaVik.DMF.CommandExtensions.NewLibrary.View;

using RallaVik.DMF.CommandExtensions.NewLibrary.Utilities;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.TreeCommands
{
    /// <summary>
    /// Registers the class as an external tree command that requires a licence and lists the three
    /// configuration files it uses.
    /// </summary>
    [DMFExtension(typeof(IExternalTreeCommandDefinition), Name = "New Library",
        RequiresLicence = true, ConfigurationFiles = new string[] { "Extensions\\CreateNewLibrary\\NewLibraries.xml", "Extensions\\CreateNewLibrary\\NewLibraryConfiguration.xml", "Extensions\\CreateNewLibrary\\NewLibraryContents.xml" }, Version = "1.0.3.0")]
    public class NewLibraryCommand : DMFRoutedUICommand, IExternalTreeCommand
    {
        // Only the library configuration file is handed to the availability and configuration
        // checks, not the other two files named in the attribute.
        private static readonly string[] s_cachedConfigurationFiles = new[] { "Extensions\\CreateNewLibrary\\NewLibraryConfiguration.xml" };
        // Static, so every instance shares one availability cache; the CanExecuteCache override
        // below returns it to the base class.
        private static readonly DMFCache s_canExecuteCache = new DMFCache();

        public Image Icon { get; }
        protected override DMFCache CanExecuteCache => s_canExecuteCache;
        public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;
        // Offered only on site collection and site nodes, and only to users holding the
        // ManageLists permission.
        public TreeItemTypes SupportedItemTypes => TreeItemTypes.SiteCollection | TreeItemTypes.Site;
        public BasePermissions RequiredPermissions => BasePermissions.ManageLists;
        public bool ExplicitlyDisabled => false;
        public IExternalTreeCommand Command => this;
        // Each read wraps the private handler in a new delegate instance.
        public System.Windows.Input.CanExecuteRoutedEventHandler CommandCanExecute => new CanExecuteRoutedEventHandler(OnCommandCanExecute);
        public System.Windows.Input.ExecutedRoutedEventHandler CommandExecuted => new ExecutedRoutedEventHandler(OnCommandExecuted);
        // With InsertPosition.Before, the menu entry is placed directly ahead of the command named
        // "CreateLibrary".
        public string InsertBefore => "CreateLibrary";
        public string InsertAt => null;
        public InsertPosition InsertPosition => InsertPosition.Before;
        public IEnumerable<IExternalTreeCommandDefinition> Children => Enumerable.Empty<IExternalTreeCommandDefinition>();
        public string InsertParent => null;


        // The menu label doubles as the command text, and the class name is the command name.
        public NewLibraryCommand() : base(CreateCommandUtility.MenuLabel, nameof(NewLibraryCommand), typeof(NewLibraryCommand))
        {
            // Supplies the icon at four scales so the host can pick one that matches the display
            // DPI.
            Icon = CommonCommandUtility.GetDpiAwareIcon("NewLibrary/Images", "ListCreateDocumentLibrary.png", "ListCreateDocumentLibrary@2x.png",
                "ListCreateDocumentLibrary@3x.png", "ListCreateDocumentLibrary@4x.png");
        }

        string IDMFCommand.Name => Name;
        string IDMFCommand.Text { get => Text; set => Text = value; }
        InputGestureCollection IDMFCommand.InputGestures => InputGestures;

        // Decides whether the menu entry is enabled, keyed by the selected node's path.
        private void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            try
            {
                // A source that is not a tree view, or a selection without a path, disables the
                // command without touching the cache.
                if (!(args.Source is IDMFTreeView treeView) || treeView.SelectedItem?.Path == null)
                {
                    args.CanExecute = false;
                    return;
                }

                string webUrl = treeView.SelectedItem.Path;
                // The site-collection flag is captured here so the cached delegate checks the node
                // type that was selected when it was created.
                bool isSiteCollection = treeView.SelectedItem.BaseItemType == TreeItemTypes.SiteCollection;

                // The selected path is the cache key, so a repeat query for the same URL can be
                // answered without rerunning the configuration check.
                args.CanExecute = CanExecuteWithCache(webUrl,
                    () => CreateCommandUtility.CanExecute(webUrl, isSiteCollection, s_cachedConfigurationFiles), null);
            }
            catch (Exception ex)
            {
                // If an exception is thrown, CanExecute is left unchanged, which for a WPF routed
                // event is false.
                Logging.LogError(ex);
            }
        }

        // Declared async void because it awaits the numbering list lookup; the try/catch below
        // covers everything after that await.
        private async void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            object source = args.Source;

            if (!(source is IDMFTreeView treeView))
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
            // Stops without showing any message of its own when the configuration check fails.
            if (!CreateCommandUtility.HasConfiguration(s_cachedConfigurationFiles, false))
            {
                return;
            }
            try
            {
                // A site collection node's own path is used as the site collection URL; for a
                // site, the URL is looked up through a REST request on the site path.
                string siteCollectionUrl = treeView.SelectedItem.BaseItemType == TreeItemTypes.SiteCollection ? treeView.SelectedItem.Path : RestRequests.GetSiteCollectionUrl(treeView.SelectedItem.Path);

                LibraryConfiguration libraryConfiguration = CreateCommandUtility.GetLibraryConfiguration(siteCollectionUrl);
                // A null result means no library configuration exists for this site collection, so
                // the user is warned and nothing opens.
                if (libraryConfiguration == null)
                {
                    string message = $"{Application.Current.Resources["_DMF_MissingLibraryConfigurationForSiteCollection"]} '{siteCollectionUrl}'.";
                    Logging.LogError(message);
                    MessageBox.Show(message, CreateCommandUtility.MenuLabel, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                // Without a library list definition there are no URL or display name for the
                // numbering list lookup below.
                if (libraryConfiguration.LibraryList == null)
                {
                    string message = string.Format(Application.Current.Resources["_DMF_MissingListConfiguration"].ToString(), $"'{libraryConfiguration.Name}'");
                    Logging.LogError(message);
                    MessageBox.Show(message, CreateCommandUtility.MenuLabel, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                // Validation also yields the site settings list name and the property mappings
                // that the site property read needs.
                if (!CreateCommandUtility.IsValidLibraryConfiguration(libraryConfiguration, out string siteSettingsList, out List<ExtendedProperty> siteTemplatePropertyValuesMappings))
                {
                    string message = string.Format(Application.Current.Resources["_DMF_InvalidConfigurationFile"].ToString(), "'Extensions\\CreateNewLibrary\\NewLibraryConfiguration.xml'");
                    Logging.LogError(message);
                    MessageBox.Show(message, CreateCommandUtility.MenuLabel, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                SitePropertyValues sitePropertyValues = null;
                // Site properties are read only when a site settings list is configured; otherwise
                // sitePropertyValues stays null and the dialog opens without them.
                if (!string.IsNullOrWhiteSpace(siteSettingsList) && !CreateCommandUtility.TryGetSiteProperties(
                    item.Path, siteSettingsList, siteTemplatePropertyValuesMappings, out sitePropertyValues))
                {
                    string message = string.Format(Application.Current.Resources["_DMF_FailedToGetValuesFromList"].ToString(), $"'{siteSettingsList}'");
                    Logging.LogError(message);
                    MessageBox.Show(message, CreateCommandUtility.MenuLabel, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                (bool listExists, string listWebUrl, string listName) = await CommonCommandUtility.TryGetNumberingList(
                    item, libraryConfiguration.LibraryList.URL, libraryConfiguration.LibraryList.DisplayName);

                // ShowDialog returns a nullable bool, so a null result counts as false and only an
                // explicit true refreshes the node.
                if (CreateNewLibraryView(item, libraryConfiguration, listExists, listWebUrl, listName, sitePropertyValues).ShowDialog() ?? false)
                {
                    treeView.RefreshSelectedItem();
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                // Any unexpected failure shows a generic error rather than the exception text,
                // which goes to the log.
                MessageBox.Show(Application.Current.Resources["_DMF__GenericError"].ToString(), CreateCommandUtility.MenuLabel, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        // Builds the dialog but does not show it; every view model property is set before
        // UpdateViewModel runs.
        private static View.NewLibraryView CreateNewLibraryView(IDMFTreeViewItem item, LibraryConfiguration libraryConfiguration, bool listExists, string listWebUrl, string listName, SitePropertyValues sitePropertyValues)
        {
            View.NewLibraryView newLibraryView = new View.NewLibraryView();

            // Sets the process main window as the owner so the modal dialog stays in front of the
            // host window.
            WindowUtility.SetProcessMainWindowOwner(newLibraryView);

            newLibraryView.nlvm.Config = libraryConfiguration;
            newLibraryView.nlvm.SitePropertyValues = sitePropertyValues;
            newLibraryView.nlvm.BaseItemType = item.BaseItemType;
            // Trailing slashes are removed, so a path ending in "/" is stored without it.
            newLibraryView.nlvm.WebUrl = item.Path.TrimEnd('/');
            newLibraryView.nlvm.WebAppUrl = item.WebAppUrl.TrimEnd('/');

            newLibraryView.nlvm.LibraryTypeLabel = libraryConfiguration.TypeLabel;
            newLibraryView.nlvm.LibraryContentLabel = libraryConfiguration.ContentLabel;
            newLibraryView.nlvm.LibraryNameLabel = libraryConfiguration.NameLabel;
            newLibraryView.nlvm.LibraryNumberLabel = libraryConfiguration.NumberLabel.Text;

            newLibraryView.nlvm.ViewTitle = CreateCommandUtility.MenuLabel;

            // The Library Numbering list is required to generate the "NumberingIdentifier", which in turn is used to construct the "LibraryName" -
            // if the required list is not available, use the LibraryNumberLabel, otherwise display it based on it's configuration
            if (!listExists && !libraryConfiguration.NumberLabel.Visible)
            {
                newLibraryView.nlvm.LibraryNumberVisible = true;
                Logging.LogInformation("Library Numbering List is not available and LibraryNumberLabel is hidden in NewLibraryConfiguration.xml, therefore showing the Library Number to the user.");
            }
            else
            {
                newLibraryView.nlvm.LibraryNumberVisible = libraryConfiguration.NumberLabel.Visible;
            }

            // Saves the final visibility, including the forced-visible case above, as the value
            // used for the default library configuration type.
            newLibraryView.nlvm.LibraryNumberVisibilityForDefaultLibraryConfigurationType = newLibraryView.nlvm.LibraryNumberVisible;

            newLibraryView.nlvm.NumberingListWebUrl = listWebUrl;
            newLibraryView.nlvm.NumberingListTitle = listName;

            // Options must be in place before UpdateViewModel, because with a single option the
            // folder structure options are also preselected there.
            AddLibraryOptionsToView(libraryConfiguration, newLibraryView);

            newLibraryView.nlvm.UpdateViewModel(readyForInitialisation: true);

            // AutoExecute is read after UpdateViewModel has run, so its value reflects the fully
            // initialised view model.
            if (newLibraryView.nlvm.AutoExecute)
            {
                newLibraryView.SetAutoExecute();
            }

            return newLibraryView;
        }

        // Turns each configured library type into a LibraryOption and preselects when the choice
        // is unambiguous.
        private static void AddLibraryOptionsToView(LibraryConfiguration libraryConfiguration, View.NewLibraryView newLibraryView)
        {
            System.Collections.ObjectModel.ObservableCollection<LibraryOption> libraryOptions = new System.Collections.ObjectModel.ObservableCollection<LibraryOption>();

            foreach (var libraryType in libraryConfiguration.LibraryTypes)
            {
                // Each library type gets its own folder structure list, copying only Name and
                // Label.
                List<FolderStructureOption> folderStructureOptions = new List<FolderStructureOption>();
                foreach (var folderStructureType in libraryType.FolderStructureTypes)
                {
                    folderStructureOptions.Add(new FolderStructureOption
                    {
                        Name = folderStructureType.Name,
                        Label = folderStructureType.Label
                    });
                }

                ExtendedProperty userExtendedProperty = null;
                // A type's extended property is offered to the user only when exactly one is
                // defined; with none, two or more, UserExtendedProperty stays null.
                if (libraryType.ExtendedProperties != null
                    && libraryType.ExtendedProperties.Properties.Count == 1)
                {
                    userExtendedProperty = libraryType.ExtendedProperties.Properties[0];
                }

                libraryOptions.Add(new LibraryOption
                {
                    Name = libraryType.Name,
                    Label = libraryType.Label,
                    LibraryConfigurationType = libraryType.LibraryConfigurationType,
                    LibraryName = libraryType.LibraryName,
                    LibraryNumber = libraryType.LibraryNumber,
                    ValidationModels = libraryType.ValidationModels,
                    folderStructureOptions = folderStructureOptions,
                    UserExtendedProperty = userExtendedProperty
                });
            }

            newLibraryView.nlvm.LibraryOptions = libraryOptions;
            // One option is selected automatically at index 0; with zero or several (for example
            // three), the index is -1 and the user must choose.
            newLibraryView.nlvm.SelectedLibraryOptionIndex = libraryOptions.Count == 1 ? 0 : -1;

            // Folder structure options and the extended property are filled in only for the
            // single-option case; otherwise they are left unset here.
            if (libraryOptions.Count == 1)
            {
                LibraryOption defaultOption = libraryOptions[0];

                // Copies the default option's list into a new observable collection rather than
                // binding the option's own list.
                newLibraryView.nlvm.FolderStructureOptions = new System.Collections.ObjectModel.ObservableCollection<FolderStructureOption>(defaultOption.folderStructureOptions);
                // The same rule applies one level down: a single folder structure is preselected,
                // while none or several leave -1.
                newLibraryView.nlvm.SelectedFolderStructureOptionIndex = defaultOption.folderStructureOptions.Count == 1 ? 0 : -1;
                newLibraryView.nlvm.UserExtendedProperty = defaultOption.UserExtendedProperty;
            }
        }
    }
}
