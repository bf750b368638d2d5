using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Caching;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Extensions.Commands;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Cache;
using RallaVik.DMF.Interop.Types;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Helpers;
using RallaVik.Solutions.Provisioning.Internal;
using Microsoft.SharePoint.Client;
using BasePermissions = RallaVik.DMF.Extensibility.BasePermissions;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    /// <summary>
    /// Context-menu command that hands library-from-template creation to a remote command, shown
    /// only when a per-user registry option is on and the user holds ManageLists.
    /// </summary>
    public class CreateLibraryFromTemplateCommand : DMFRoutedUICommand, IMenuCommand
    {
        /// <summary>
        /// Static per command type; a cached result also holds the registry option's value, so
        /// changing the option has no effect until that entry is gone.
        /// </summary>
        private static readonly DMFCache s_canExecuteCache = new DMFCache();

        protected override DMFCache CanExecuteCache => s_canExecuteCache;

        public Image Icon { get; }

        /// <summary>
        /// A fixed policy name, since this command has no menu context to supply one.
        /// </summary>
        public string GetPolicySettingName() => "AddFromTemplate";

        /// <summary>
        /// The title is fixed text rather than coming from a menu response.
        /// </summary>
        public CreateLibraryFromTemplateCommand()
            : base("New Library from Template", typeof(CreateLibraryFromTemplateCommand).Name, typeof(CreateLibraryFromTemplateCommand))
        {
            Icon = TreeViewCommandHelper.GetIcon(@"Images/DMF_TreeView/ListCreateDocumentLibrary_16x16.png");
        }

        /// <summary>
        /// Polled by WPF, so both the registry read and the server check go through the cache.
        /// </summary>
        void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var tree)) return;

            string siteUrl = tree.SelectedItem.Path;

            // Keyed by path, item ID and login name, so results are per user and per tree item.
            string cacheKey = string.Join("|", siteUrl, tree.SelectedItem.ID.ToString(), BusinessProcessor.LoginName);

            args.CanExecute = CanExecuteWithCache(cacheKey, () => CanCreateLibraryFromTemplateExecute(siteUrl));
        }

        /// <summary>
        /// The cheap local registry check runs first, so no server call is made while the option is
        /// off.
        /// </summary>
        private static bool CanCreateLibraryFromTemplateExecute(string siteUrl)
        {
            if (!RegisteryDMFUserOptionsCreateLibraryEnabled()) return false;

            return ProvisionCommand.CsomHelper.HasEffectivePermission(siteUrl, PermissionKind.ManageLists);
        }

        /// <summary>
        /// A missing key or value yields null, which counts as disabled; the option must be set to
        /// true to enable the command.
        /// </summary>
        private static bool RegisteryDMFUserOptionsCreateLibraryEnabled()
        {
            var response = RegistryHelper.Get_HKEY_CURRENT_USER_RegistryKey_Name_BooleanValue(@"Software\RallaVik\DMF\UserOptions", @"DisplayCreateDocLibButton");

            return response ?? false;
        }

        /// <summary>
        /// Errors, including a failed handle lookup, are logged and swallowed.
        /// </summary>
        private static void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                // Checked again because execution may be routed without a fresh CanExecute.
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var tree)) return;

                // Creation happens in the remote command, so no dialog is opened and the tree is
                // not refreshed here.
                var remoteCommand = new RemoteCommandManager();
                string siteUrl = tree.SelectedItem.Path;

                // The window handle of the event source is passed as a 64-bit integer so the
                // remote side can parent its UI to this window.
                remoteCommand.ExecuteCommand(RallaVik.DMF.Interop.Types.TreeCommands.xCmdInvokeNewDocLibFromTemplates, siteUrl, WindowUtility.GetWindowHandle(args.Source as DependencyObject).ToInt64());
            }
            catch (Exception e)
            {
                // Only the message is logged, not the stack trace.
                Log.FullLog($@"{nameof(CreateLibraryFromTemplateCommand)}.{MethodBase.GetCurrentMethod().Name} error. "
                            + e.Message);
            }
        }

        #region IExternalTreeCommand Members

        /// <summary>
        /// Get the mode which this command is available in. Command will be
        /// available in all modes that are set
        /// </summary>
        public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;

        /// <summary>
        /// Get the item types that this command will be available for.
        /// The command will be available for all item types that are set.
        /// </summary>
        public TreeItemTypes SupportedItemTypes => TreeItemTypes.SiteCollection | TreeItemTypes.Site;

        /// <summary>
        /// The permissions required to execute this command
        /// </summary>
        public BasePermissions RequiredPermissions => BasePermissions.ManageLists;

        /// <summary>
        /// Return false if you want to disable this command completely
        /// </summary>
        public bool ExplicitlyDisabled => false;

        /// <summary>
        /// The command to execute when user activates menu item
        /// </summary>
        public IExternalTreeCommand Command => this;

        /// <summary>
        /// Command to execute to determine if menu item should be enabled or disabled
        /// </summary>
        public CanExecuteRoutedEventHandler CommandCanExecute => OnCommandCanExecute;

        /// <summary>
        /// Command that is executed when menu item is activated
        /// </summary>
        public ExecutedRoutedEventHandler CommandExecuted => OnCommandExecuted;

        /// <summary>
        /// Get the name of the default command item that this command should
        /// be immediately inserted before. If null, command will be inserted
        /// relative to parent and position values.
        /// </summary>
        public string InsertBefore => null;


        /// <summary>
        /// Get the name of the default tree command item that this command should
        /// be inserted at. If you are trying to inject a sub-menu into a default
        /// DMF menu structure, you should specify the command there these
        /// submenu items belong.
        /// </summary>
        public string InsertAt => null;

#pragma warning disable SA1203 // InsertPosition must be declared before parent
        /// <summary>
        /// Gets the position the command should have relative to the parent
        /// defined in the Parent property or where the command needs to be
        /// inserted relative to the command specified in InsertBefore property
        /// </summary>
        public InsertPosition InsertPosition => InsertPosition.Before;
#pragma warning restore SA1203

        /// <summary>
        /// Get sub-commands that should be inserted below the menu item
        /// </summary>
        public IEnumerable<IExternalTreeCommandDefinition> Children => Enumerable.Empty<IExternalTreeCommandDefinition>();

        /// <summary>
        /// Get the name of the default tree command item that this command should
        /// be inserted into the Children collection of.
        /// </summary>
        public string InsertParent => null;

        #endregion

        #region IDMFCommand Members

        /// <summary>
        /// Forwards to the routed-command base so the interface and WPF share one name, text and
        /// gesture set.
        /// </summary>
        string IDMFCommand.Name => base.Name;

        string IDMFCommand.Text { get => base.Text; set => base.Text = value; }

        InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;

        #endregion
    }
}
