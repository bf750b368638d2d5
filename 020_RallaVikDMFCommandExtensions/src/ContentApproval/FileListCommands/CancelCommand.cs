/*
 * Cancels a file's approval from the file list by calling CommandUtility.CancelApprovalAsync, with
 * no dialog. The enabled state comes from CommandUtility.CanCancel on the first selected item.
 * That answer is cached per file path for ten seconds in a cache owned by this class. After the
 * awaited call finishes, fails, or is skipped for an empty selection, the file list is refreshed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Caching;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using RallaVik.DMF.CommandExtensions.ContentApproval.Utilities;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Cache;

namespace RallaVik.DMF.CommandExtensions.ContentApproval.FileListCommands
{
    public class CancelCommand : DMFRoutedUICommand, IExternalItemCommand, IDMFItemCommand, IDMFCommand, ICommand, IExternalItemCommandDefinition
    {
        /// <summary>
        /// Static, so every CancelCommand instance shares it, and it is separate from the other
        /// commands' caches.
        /// </summary>
        static readonly DMFCache s_canExecuteCache = new DMFCache();
        protected override DMFCache CanExecuteCache => s_canExecuteCache;
        public Image Icon { get; }


        public CancelCommand() : base(
            Application.Current.Resources["_DMF_CancelApproval"].ToString(),
            nameof(CancelCommand),
            typeof(CancelCommand))
        {
            Icon = CommonCommandUtility.GetDpiAwareIcon(
                "ContentApproval/Images",
                "RejectApprovalRequest.png",
                "RejectApprovalRequest@2x.png",
                "RejectApprovalRequest@3x.png",
                "RejectApprovalRequest@4x.png");
        }


        #region IExternalItemCommandDefinition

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
        /// <summary>
        /// Only one item may be selected, and the handlers likewise act on the first selected item.
        /// </summary>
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
                // With no file list or no selection, selectedItem is null and reading FullFilePath
                // throws. The catch logs it and CanExecute stays false, so the command is
                // disabled.
                var selectedItem = (args.Source as IDMFFileList)?.SelectedItems?.FirstOrDefault();
                args.CanExecute = CanExecuteWithCache(
                    selectedItem.FullFilePath,
                    () => CommandUtility.CanCancel(selectedItem),
                    new CacheItemPolicy() { AbsoluteExpiration = DateTimeOffset.Now.AddSeconds(10) });
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        /// <summary>
        /// This is async void, so the routing caller returns at the first await. Failures of the
        /// awaited cancellation are still caught below because the await sits inside try.
        /// </summary>
        async void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            var fileList = args.Source as IDMFFileList;
            try
            {
                var selectedItem = fileList?.SelectedItems.FirstOrDefault();
                if (selectedItem == null)
                {
                    return;
                }

                await CommandUtility.CancelApprovalAsync(selectedItem.SitePath, selectedItem.FullFilePath);
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
            finally
            {
                // This runs after the cancellation task completes or faults, and also after the
                // early return for an empty selection.
                fileList?.RefreshFiles();
            }
        }

        #endregion

    }
}
