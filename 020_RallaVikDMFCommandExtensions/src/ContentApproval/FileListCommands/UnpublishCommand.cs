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
    public class UnpublishCommand : DMFRoutedUICommand, IExternalItemCommand, IDMFItemCommand, IDMFCommand, ICommand, IExternalItemCommandDefinition
    {
        static readonly DMFCache s_canExecuteCache = new DMFCache();
        protected override DMFCache CanExecuteCache => s_canExecuteCache;
        public Image Icon { get; }


        public UnpublishCommand() : base(
            Application.Current.Resources["_DMF_Unpublish"].ToString(),
            nameof(UnpublishCommand),
            typeof(UnpublishCommand))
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
                var selectedItem = (args.Source as IDMFFileList)?.SelectedItems?.FirstOrDefault();
                args.CanExecute = CanExecuteWithCache(
                    selectedItem.FullFilePath,
                    () => CommandUtility.CanUnpublish(selectedItem),
                    new CacheItemPolicy() { AbsoluteExpiration = DateTimeOffset.Now.AddSeconds(10) });
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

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
                fileList?.RefreshFiles();
            }
        }

        #endregion

    }
}
