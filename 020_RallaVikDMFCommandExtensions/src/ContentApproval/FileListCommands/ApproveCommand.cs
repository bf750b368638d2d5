/*
 * Adds a file-list command that opens ApproveRejectWindow for one selected file. The host asks
 * OnCommandCanExecute whether the command is enabled; the handler puts the first selected item to
 * CommandUtility.CanApprove and caches the answer under that file's path for ten seconds.
 * OnCommandExecuted shows the window modally for the item's site and file path. It then refreshes
 * the file list in every outcome: after the dialog closes, after a failure, or when nothing was
 * selected.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Caching;
using System.Windows;
using System.Windows.Controls;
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
    using IDMFFileListItem = RallaVik.DMF.Extensibility.IDMFFileListItem;
    public class ApproveCommand : DMFRoutedUICommand, IExternalItemCommand, IDMFItemCommand, IDMFCommand, ICommand, IExternalItemCommandDefinition
    {
        /// <summary>
        /// Static, so every ApproveCommand instance shares this one cache. The override below hands
        /// it to the base class, so entries stay apart from the sibling commands' caches even under
        /// the same file path.
        /// </summary>
        static readonly DMFCache s_canExecuteCache = new DMFCache();
        protected override DMFCache CanExecuteCache => s_canExecuteCache;
        public Image Icon { get; }


        public ApproveCommand() : base(
            string.Format("{0}/{1}", Application.Current.Resources["_DMF_Approve"], Application.Current.Resources["_DMF_Reject"]),
            nameof(ApproveCommand),
            typeof(ApproveCommand))
        {
            Icon = CommonCommandUtility.GetDpiAwareIcon(
                "ContentApproval/Images",
                "ApproveApprovalRequest.png",
                "ApproveApprovalRequest@2x.png",
                "ApproveApprovalRequest@3x.png",
                "ApproveApprovalRequest@4x.png");
        }


        #region IExternalItemCommandDefinition

        /// <summary>
        /// Each read returns a new empty list, so this command has no child commands.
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

        /// <summary>
        /// These explicit IDMFCommand members forward to the routed command's own Name, Text and
        /// InputGestures.
        /// </summary>
        string IDMFCommand.Name => base.Name;

        string IDMFCommand.Text { get => Text; set => Text = value; }

        InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;

        #endregion

        #region Event Handlers

        void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            try
            {
                // Only the first selected item is consulted. A null list or an empty selection
                // leaves selectedItem null, so reading FullFilePath throws; the catch logs it and
                // CanExecute keeps its false default.
                var selectedItem = (args.Source as IDMFFileList)?.SelectedItems?.FirstOrDefault();
                args.CanExecute = CanExecuteWithCache(
                    selectedItem.FullFilePath,
                    () => CommandUtility.CanApprove(selectedItem),
                    new CacheItemPolicy() { AbsoluteExpiration = DateTimeOffset.Now.AddSeconds(10) });
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            var fileList = args.Source as IDMFFileList;
            try
            {
                var selectedItem = fileList?.SelectedItems.FirstOrDefault();
                if (selectedItem == null)
                {
                    // Returning from inside try still runs the finally block, so the list
                    // refreshes even with nothing selected.
                    return;
                }

                var approveWindow = new ApproveRejectWindow(selectedItem.SitePath, selectedItem.FullFilePath);
                WindowUtility.SetProcessMainWindowOwner(approveWindow);
                // ShowDialog blocks until the user closes the window, so the refresh in finally
                // sees whatever the dialog changed.
                approveWindow.ShowDialog();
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
