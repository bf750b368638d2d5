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
    /// Context-menu command that opens the new-subsite dialog for a selected site collection or
    /// site, enabled only when the user holds ManageWeb there.
    /// </summary>
    public class CreateSiteCommand : DMFRoutedUICommand, IMenuCommand
    {
        /// <summary>
        /// Shared by every instance: it supplies the menu title, the policy setting name and the
        /// context handed to the dialog.
        /// </summary>
        private static readonly UIMenuContext s_menuContext = new UIMenuContext("CREATE_SITE", UIOptionType.uiBtn, SpScope.SCOPE_SITECOLLECTION, "New Site", "NewSite");
        /// <summary>
        /// Static so the permission results are kept across instances of this command, but separate
        /// from the other commands' caches.
        /// </summary>
        private static readonly DMFCache s_canExecuteCache = new DMFCache();

        protected override DMFCache CanExecuteCache => s_canExecuteCache;

        public Image Icon { get; }

        public string GetPolicySettingName() => s_menuContext.PolicySettingName;

        /// <summary>
        /// The title comes from the menu response for the shared context, so it is resolved once
        /// per construction rather than hard-coded.
        /// </summary>
        public CreateSiteCommand()
            : base(BusinessProcessor.GetMenuResponse(s_menuContext).GetTitle(), typeof(CreateSiteCommand).Name, typeof(CreateSiteCommand))
        {
            Icon = TreeViewCommandHelper.GetIcon(@"Images/DMF_TreeView/SharePoint_16x16.png");
        }

        /// <summary>
        /// Called often by WPF command routing, so the permission check goes through the cache
        /// instead of hitting the server each time.
        /// </summary>
        void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var tree)) return;

            string siteUrl = tree.SelectedItem.Path;

            // The key joins path, item ID and login name, so a cached answer is never reused for
            // another user or another tree item with the same path.
            string cacheKey = string.Join("|", siteUrl, tree.SelectedItem.ID.ToString(), BusinessProcessor.LoginName);

            args.CanExecute = CanExecuteWithCache(cacheKey, () => CanCreateSiteExecute(siteUrl));
        }

        /// <summary>
        /// A server round trip: the item is enabled only when the current user has ManageWeb on the
        /// selected web.
        /// </summary>
        private static bool CanCreateSiteExecute(string siteUrl) => ProvisionCommand.CsomHelper.HasEffectivePermission(siteUrl, PermissionKind.ManageWeb);

        /// <summary>
        /// Any failure here is logged and swallowed, so the menu action never throws back into the
        /// tree.
        /// </summary>
        private static void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                // Checked again because execution can be routed without a fresh CanExecute pass.
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var tree)) return;

                // Trim terminal slashes off the path
                string siteUrl = tree.SelectedItem.Path.TrimEnd('/');

                // Configure UI Window
                var createSiteWindow = new SiteView(s_menuContext, tree.SelectedItem);
                // Owning the dialog by the main window keeps it modal over the application and
                // centred with it.
                WindowUtility.SetProcessMainWindowOwner(createSiteWindow);
                // The URL is set before ShowDialog because the dialog blocks until closed.
                createSiteWindow.svvm.SiteUrl = siteUrl;

                // Show window
                if (createSiteWindow.ShowDialog() == true)
                {
                    // Only a confirmed dialog refreshes the node; cancel or close leaves the tree
                    // untouched.
                    tree.RefreshSelectedItem();
                }
            }
            catch (Exception e)
            {
                // Only the message is logged, so the stack trace is lost.
                Log.FullLog($@"{nameof(CreateSiteCommand)}.{MethodBase.GetCurrentMethod().Name} error. " + e.Message);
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
        public BasePermissions RequiredPermissions => BasePermissions.ManageWeb;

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
        /// Explicit members forward to the routed-command base so the interface and WPF see one
        /// name, text and gesture set.
        /// </summary>
        string IDMFCommand.Name => base.Name;

        string IDMFCommand.Text { get => base.Text; set => base.Text = value; }

        InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;

        #endregion
    }
}
