/*
 * Opens PublishWindow for one selected file in the file list. The enabled state comes from
 * CommandUtility.CanPublish on the first selected item, held in this class's own static cache.
 * When run, the command shows the window modally with an owner set through WindowUtility. It then
 * refreshes the file list in every outcome.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Caching;
using System.Windows;
using System.Windows.Input;

using RallaVik.DMF.CommandExtensions.ContentApproval.Utilities;
using RallaVik.DMF.CommandExtensions.ContentApproval.View;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Cache;

namespace RallaVik.DMF.CommandExtensions.ContentApproval.FileListCommands
{
    public class PublishCommand : DMFRoutedUICommand, IExternalItemCommand, IDMFItemCommand, IDMFCommand, ICommand, IExternalItemCommandDefinition
    {
        /// <summary>
        /// Static and per class: every PublishCommand instance shares it, while sibling commands
        /// keep separate caches.
        /// </summary>
        static readonly DMFCache s_canExecuteCache = new DMFCache();
        protected override DMFCache CanExecuteCache => s_canExecuteCache;
        /// <summary>
        /// No icon is provided, unlike the approve and cancel commands, so readers of Icon get
        /// null.
        /// </summary>
        public System.Windows.Controls.Image Icon => null;


        public PublishCommand() : base(
            Application.Current.Resources["_DMF_Publish"].ToString(),
            nameof(PublishCommand),
            typeof(PublishCommand))
        {
        }


        #region IExternalItemCommandDefinition

        /// <summary>
        /// Each read returns a new empty list, so this command has no children of its own.
        /// </summary>
        public IEnumerable<IExternalItemCommandDefinition> Children => new List<IExternalItemCommandDefinition>();
        public IExternalItemCommand Command => this;
        public CanExecuteRoutedEventHandler? CommandCanExecute => new CanExecuteRoutedEventHandler(OnCommandCanExecute);
        public ExecutedRoutedEventHandler? CommandExecuted => new ExecutedRoutedEventHandler(OnCommandExecuted);
        public bool ExplicitlyDisabled => false;
        public string? InsertParent => null;
        public string InsertAt => string.Empty;
        public string? InsertBefore => null;
        public InsertPosition InsertPosition => InsertPosition.After;
        public BasePermissions RequiredPermissions => BasePermissions.Open;
        public bool RequiresItemSelection => true;
        public ItemTypes SupportedItemTypes => ItemTypes.Default | ItemTypes.Lite;
        public bool SupportsMultipleSelection => false;

        string IDMFCommand.Name => base.Name;

        string IDMFCommand.Text { get => Text; set => Text = value; }

        InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;

        #endregion

        #region Event Handlers

        void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            try
            {
                // SelectedItems may be null here. The null-conditional turns that into a null item
                // instead of an exception at this point.
                var selectedItem = (args.Source as IDMFFileList)?.SelectedItems?.FirstOrDefault();
                // Results are cached under the file path for 10 seconds. A null selection
                // throws on FullFilePath, which is logged, and CanExecute stays false.
                args.CanExecute = CanExecuteWithCache(
                    selectedItem.FullFilePath,
                    () => CommandUtility.CanPublish(selectedItem),
                    new CacheItemPolicy() { AbsoluteExpiration = DateTimeOffset.Now.AddSeconds(10) });
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            // The file list is captured before try so the finally block can refresh it even when
            // the selection lookup throws.
            var fileList = args.Source as IDMFFileList;
            try
            {
                var selectedItem = fileList?.SelectedItems.FirstOrDefault();
                if (selectedItem == null)
                {
                    // The early return still passes through finally, so the list is refreshed.
                    return;
                }

                var publishWindow = new PublishWindow(selectedItem.SitePath, selectedItem.FullFilePath);
                // The owner is set before ShowDialog, which blocks until the window closes. The
                // refresh therefore follows the user's choice in the window.
                WindowUtility.SetProcessMainWindowOwner(publishWindow);
                publishWindow.ShowDialog();
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
            finally
            {
                fileList?.RefreshFiles();
            }
        }

        #endregion

    }
}
