/*
 * Groups the approve, cancel, publish and unpublish commands as children of one parent entry,
 * marked by the DMFExtension attribute as an IExternalItemCommandDefinition extension. The entry
 * is placed before "ViewHistory" and accepts multiple selection. It is enabled when
 * CommandUtility.CanApproveContent allows the first selected item, with the answer cached for ten
 * seconds per file path. Running the parent does nothing itself; the children carry the work.
 */
using RallaVik.DMF.CommandExtensions.ContentApproval.Utilities;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Cache;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Caching;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace RallaVik.DMF.CommandExtensions.ContentApproval.FileListCommands
{
    using IDMFFileListItem = RallaVik.DMF.Extensibility.IDMFFileListItem;

    [DMFExtension(typeof(IExternalItemCommandDefinition), Name = "Content Approval", RequiresLicence = false, Version = "1.0.0.0")]
    public class ContentApprovalCommand : DMFRoutedUICommand, IExternalItemCommand, IDMFItemCommand, IDMFCommand, ICommand, IExternalItemCommandDefinition
    {
        /// <summary>
        /// This static cache is distinct from each child's, so the parent's CanApproveContent
        /// answers never mix with theirs.
        /// </summary>
        static readonly DMFCache s_canExecuteCache = new DMFCache();
        /// <summary>
        /// The list is built once, when the type is first used, after the cache in declaration
        /// order. Each child constructor reads Application.Current.Resources, so the application
        /// object must exist by then. Every read of Children returns these same instances.
        /// </summary>
        static readonly List<IExternalItemCommandDefinition> s_children = new List<IExternalItemCommandDefinition>()
        {
            new ApproveCommand(),
            new CancelCommand(),
            new PublishCommand(),
            new UnpublishCommand()
        };


        protected override DMFCache CanExecuteCache => s_canExecuteCache;
        public Image Icon { get; }


        public ContentApprovalCommand() : base(
            Application.Current.Resources["_DMF_ContentApproval"].ToString(),
            nameof(ContentApprovalCommand),
            typeof(ContentApprovalCommand))
        {
            Icon = CommonCommandUtility.GetDpiAwareIcon(
                "ContentApproval/Images",
                "AcceptTask.png",
                "AcceptTask@2x.png",
                "AcceptTask@3x.png",
                "AcceptTask@4x.png");
        }


        #region IExternalItemCommandDefinition

        public IEnumerable<IExternalItemCommandDefinition> Children => s_children;
        public IExternalItemCommand Command => this;
        public CanExecuteRoutedEventHandler? CommandCanExecute => new CanExecuteRoutedEventHandler(OnCommandCanExecute);
        public ExecutedRoutedEventHandler? CommandExecuted => new ExecutedRoutedEventHandler(OnCommandExecuted);
        public bool ExplicitlyDisabled => false;
        public string? InsertParent => null;
        /// <summary>
        /// Placement comes from InsertBefore with InsertPosition.Before, so InsertAt is null here
        /// instead of the empty string the child commands use.
        /// </summary>
        public string? InsertAt => null;
        public string? InsertBefore => "ViewHistory";
        public InsertPosition InsertPosition => InsertPosition.Before;
        public BasePermissions RequiredPermissions => BasePermissions.Open;
        public bool RequiresItemSelection => true;
        public ItemTypes SupportedItemTypes => ItemTypes.Default | ItemTypes.Lite;
        /// <summary>
        /// Multiple selection is allowed here, while the shown children allow one item. CanExecute
        /// still judges only the first selected item.
        /// </summary>
        public bool SupportsMultipleSelection => true;

        string IDMFCommand.Name => base.Name;

        string IDMFCommand.Text { get => Text; set => Text = value; }

        InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;

        #endregion

        #region Event Handlers

        void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            try
            {
                // A null selection makes the FullFilePath read throw. The exception is logged and
                // the command stays disabled.
                var selectedItem = (args.Source as IDMFFileList)?.SelectedItems?.FirstOrDefault();
                args.CanExecute = CanExecuteWithCache(
                    selectedItem.FullFilePath,
                    () => CommandUtility.CanApproveContent(selectedItem),
                    new CacheItemPolicy() { AbsoluteExpiration = DateTimeOffset.Now.AddSeconds(10) });
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            // Nothing to do, commands handled internally
        }

        #endregion
    }
}
