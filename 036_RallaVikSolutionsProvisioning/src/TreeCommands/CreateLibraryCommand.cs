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
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning.Helpers;
using RallaVik.Solutions.Provisioning.Internal;
using RallaVik.Solutions.Provisioning.View;
using Microsoft.SharePoint.Client;
using BasePermissions = RallaVik.DMF.Extensibility.BasePermissions;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    /// <summary>
    /// Context-menu command that opens the new-library dialog for a selected site collection or
    /// site, enabled only when the user holds ManageLists there.
    /// </summary>
    public class CreateLibraryCommand : DMFRoutedUICommand, IMenuCommand
    {
        /// <summary>
        /// Shared by every instance and passed to the dialog; library scope here, unlike the
        /// site-collection scope of the subsite command.
        /// </summary>
        private static readonly UIMenuContext s_menuContext = new UIMenuContext("CREATE_LIBRARY", UIOptionType.uiBtn, SpScope.SCOPE_LIBRARY, "New Library", "NewLibrary");
        /// <summary>
        /// Static and per command type, so cached answers here never mix with the other commands'
        /// permission results.
        /// </summary>
        private static readonly DMFCache s_canExecuteCache = new DMFCache();

        protected override DMFCache CanExecuteCache => s_canExecuteCache;

        public Image Icon { get; }

        public string GetPolicySettingName() => s_menuContext.PolicySettingName;

        /// <summary>
        /// The title is resolved from the menu response for the shared context when the command is
        /// built.
        /// </summary>
        public CreateLibraryCommand()
            : base(BusinessProcessor.GetMenuResponse(s_menuContext).GetTitle(), typeof(CreateLibraryCommand).Name, typeof(CreateLibraryCommand))
        {
            Icon = TreeViewCommandHelper.GetIcon(@"Images/DMF_TreeView/ListCreateDocumentLibrary_16x16.png");
        }

        /// <summary>
        /// WPF polls this often, so the server check is wrapped in the cache.
        /// </summary>
        void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var tree)) return;

            string siteUrl = tree.SelectedItem.Path;

            // Path, item ID and login name together keep cached results apart per user and per
            // tree item.
            string cacheKey = string.Join("|", siteUrl, tree.SelectedItem.ID.ToString(), BusinessProcessor.LoginName);

            args.CanExecute = CanExecuteWithCache(cacheKey, () => CanCreateLibraryExecute(siteUrl));
        }

        /// <summary>
        /// Needs ManageLists on the selected web; each uncached call is a server round trip.
        /// </summary>
        private static bool CanCreateLibraryExecute(string siteUrl) => ProvisionCommand.CsomHelper.HasEffectivePermission(siteUrl, PermissionKind.ManageLists);

        /// <summary>
        /// Errors are logged and swallowed so a failed dialog cannot break the tree.
        /// </summary>
        private static void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                // CanExecute is not assumed to have run, so the arguments are validated again.
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var tree)) return;
                // Unlike the subsite command, trailing slashes are not trimmed, so the dialog gets
                // the path exactly as the tree holds it.
                string siteUrl = tree.SelectedItem.Path;

                // Configure UI Window
                var createLibraryWindow = new LibraryView(s_menuContext, tree.SelectedItem);
                // Owning the dialog by the main window keeps it modal over the application.
                WindowUtility.SetProcessMainWindowOwner(createLibraryWindow);
                // Set before ShowDialog, which blocks until the dialog closes.
                createLibraryWindow.lvvm.SiteUrl = siteUrl;

                // Show window
                if (createLibraryWindow.ShowDialog() == true) tree.RefreshSelectedItem();
            }
            catch (Exception e)
            {
                // Only the exception message is recorded.
                Log.FullLog($@"{nameof(CreateLibraryCommand)}.{MethodBase.GetCurrentMethod().Name} error. "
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
        /// Forwards to the routed-command base so both views of the command agree.
        /// </summary>
        string IDMFCommand.Name => base.Name;

        string IDMFCommand.Text { get => base.Text; set => base.Text = value; }

        InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;

        #endregion
    }
}
