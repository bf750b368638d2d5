/*
 * Tree context-menu command that creates a document set with a predefined folder structure, one
 * instance per configured menu entry, identified by its display text and document-set name.
 * Enablement validates the tree selection, refreshes configuration and caches the result per item
 * path and label. Execution revalidates the selection and hands off to SharedOnCommandExecuted.
 * Both handlers catch and log exceptions, so none escape into WPF command routing.
 */
using System;
using System.Runtime.Caching;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.Utilities;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Cache;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.TreeCommands
{
    public class CreateDocSetWithFolderCommand : DMFRoutedUICommand, IExternalTreeCommand
    {
        private readonly string _docSetName;
        private readonly string _displayText;

        /// <summary>
        /// The cache is shared through CommandUtility, which is why the key below includes this
        /// command's label and not just the item path.
        /// </summary>
        protected override DMFCache CanExecuteCache => CommandUtility.CanExecuteCache;

        /// <summary>
        /// Offered in SharePoint and Favourites trees, on libraries and folders, and only to users
        /// who can add list items.
        /// </summary>
        public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;

        public TreeItemTypes SupportedItemTypes => TreeItemTypes.Library | TreeItemTypes.Folder;

        public BasePermissions RequiredPermissions => BasePermissions.AddListItems;
        public bool ExplicitlyDisabled => false;

        public IExternalTreeCommand Command => this;

        public CanExecuteRoutedEventHandler CommandCanExecute => OnCommandCanExecute;

        public ExecutedRoutedEventHandler CommandExecuted => OnCommandExecuted;

        public string InsertBefore => null;

        public string InsertAt => "";

        public InsertPosition InsertPosition => InsertPosition.Before;

        /// <summary>
        /// Returns a new empty list on each access, so the command has no submenu entries.
        /// </summary>
        public System.Collections.Generic.IEnumerable<IExternalTreeCommandDefinition> Children => new System.Collections.Generic.List<IExternalTreeCommandDefinition>();

        public Image Icon { get; }

        public string InsertParent => null;

        public CreateDocSetWithFolderCommand(string displayText, string docSetName) : base(displayText, displayText, typeof(CreateDocSetWithFolderCommand))
        {
            // A null name becomes empty, so the handlers always pass a string on.
            _docSetName = docSetName ?? string.Empty;
            _displayText = displayText;
            // Supplies icon files for four DPI scales so the right size can be chosen per display.
            Icon = CommonCommandUtility.GetDpiAwareIcon("CreateDocumentSet/Images", "Folder.png", "Folder@2x.png", "Folder@3x.png", "Folder@4x.png");
        }

        private void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            try
            {
                // An invalid selection disables the command without refreshing configuration or
                // touching the cache.
                if (!CommandUtility.ValidateCanExecute(args, out var idmfTreeView, out var selectedItem, true))
                {
                    args.CanExecute = false;
                    return;
                }

                CommandUtility.EnsureUpdatedConfig();

                // For example, path '/sites/a/Docs' with label 'Project' gives the key
                // '/sites/a/Docs|Project'. The sliding policy drops that entry after two minutes
                // without access, so the check re-runs then.
                args.CanExecute = CanExecuteWithCache(selectedItem.Path + "|" + Text, () => CommandUtility.CanExecute(selectedItem, _docSetName, out _),
                    new CacheItemPolicy
                    {
                        SlidingExpiration = TimeSpan.FromMinutes(2)
                    });
            }
            catch (Exception ex)
            {
                // On an exception, CanExecute is not set here, and WPF treats its default as
                // false.
                Logging.LogError(ex);
            }
        }

        /// <summary>
        /// async void because routed handlers must return void; this try block is the only place
        /// exceptions from the awaited work are observed.
        /// </summary>
        private async void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                // The selection is checked again at run time, since CanExecute may have come from
                // the cache.
                if (!CommandUtility.ValidateCanExecute(args, out var idmfTreeView, out var idmfTreeViewItem, false))
                {
                    return;
                }

                await SharedOnCommandExecuted.CreateDocumentSetWithFoldersAsync(idmfTreeView, idmfTreeViewItem, _docSetName, _displayText);
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        #region Explicit IDMFCommand Method Overrides

        /// <summary>
        /// Explicit interface members forward to the inherited RoutedUICommand properties, so both
        /// views share one name, text and gesture set.
        /// </summary>
        string IDMFCommand.Name => Name;

        string IDMFCommand.Text
        {
            get => Text;
            set => Text = value;
        }

        InputGestureCollection IDMFCommand.InputGestures => InputGestures;

        #endregion  
    }
}
