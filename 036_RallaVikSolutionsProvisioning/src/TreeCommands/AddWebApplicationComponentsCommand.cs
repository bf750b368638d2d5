/*
 * Adds a tree command for web application nodes that opens FeaturesView at web-application scope.
 * Unlike the site and library commands, it reads the node's WebAppUrl. Its enablement test first
 * checks the URL kind and only then queries CSOM for ManagePermissions. The result is cached per
 * URL, node ID and user through the base class and a static DMFCache. Executing it shows the
 * dialog modally and discards the result, so the tree is not refreshed afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Extensions.Commands;
using RallaVik.DMF.Interop.Cache;
using Microsoft.SharePoint.Client;
using BasePermissions = RallaVik.DMF.Extensibility.BasePermissions;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Domain.UI;
using System.Windows.Controls;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Internal;
using RallaVik.Solutions.Provisioning.View;
using RallaVik.Solutions.Provisioning.Helpers;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    public class AddWebApplicationComponentsCommand : DMFRoutedUICommand, IMenuCommand, IExternalTreeCommand
    {
        /// <summary>
        /// This class's own static cache, separate from the site and library commands' caches.
        /// </summary>
        private static readonly DMFCache s_canExecuteCache = new DMFCache();
        /// <summary>
        /// Carries SpScope.WebApplication, which FeaturesView receives unchanged when the command
        /// runs.
        /// </summary>
        private static readonly UIMenuContext s_menuContext = new UIMenuContext(
            "ADD_WEBAPPLICATION_FEATURES",
            UIOptionType.Provision,
            SpScope.WebApplication,
            "Add Web Application Components",
            "AddWebApplication");

        protected override DMFCache CanExecuteCache => s_canExecuteCache;

        public Image Icon { get; }

        public string GetPolicySettingName()
        {
            return s_menuContext.PolicySettingName;
        }

        /// <summary>
        /// The constructor takes its title from the business layer's menu response for this
        /// context, and the icon from an image path.
        /// </summary>
        public AddWebApplicationComponentsCommand() : base(BusinessProcessor.GetMenuResponse(s_menuContext).GetTitle(), nameof(AddWebApplicationComponentsCommand), typeof(AddWebApplicationComponentsCommand))
        {
            Icon = TreeViewCommandHelper.GetIcon("Images/DMF_TreeView/CreateSubsite_16x16.png");
        }

        #region IExternalTreeCommand members

        private void OnCommandCanExecute(object sender, System.Windows.Input.CanExecuteRoutedEventArgs args)
        {
            // On a failed validation the handler returns early, leaving the command disabled by
            // WPF default.
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeView))
                return;

            // WebAppUrl rather than Path, so the cache key and permission test target the web
            // application address.
            var webApplicationUrl = treeView.SelectedItem.WebAppUrl;

            // Example: URL A, ID 1 and login L give the key "A|1|L". A different login gets its
            // own cached entry.
            string cacheKey = String.Join("|",
                webApplicationUrl,
                treeView.SelectedItem.ID.ToString(),
                BusinessProcessor.LoginName);

            // CanAddWebApplicationComponents runs only if CanExecuteWithCache invokes the
            // delegate.
            args.CanExecute = CanExecuteWithCache(cacheKey, () => CanAddWebApplicationComponents(webApplicationUrl));
        }

        /// <summary>
        /// Allowed only for SharePoint Online addresses that are not OneDrive, and only to a user
        /// who may manage permissions there, as the other components commands ask of their site.
        /// RequiredPermissions stays EmptyMask: a web application node carries no permission mask.
        /// </summary>
        private bool CanAddWebApplicationComponents(string webApplicationUrl)
        {
            // With && short-circuiting left to right, an address that is not SharePoint Online, or
            // is OneDrive, returns false before any CSOM request.
            return  SharePointHelper.IsOffice365SharePoint(webApplicationUrl) 
                && !SharePointHelper.IsOffice365OneDrive(webApplicationUrl)
                && ProvisionCommand.CsomHelper.HasEffectivePermission(webApplicationUrl, PermissionKind.ManagePermissions);
        }

        private void OnCommandExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs args)
        {
            try
            {
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeView))
                    return;

                var fv = new FeaturesView(s_menuContext, treeView.SelectedItem);
                WindowUtility.SetProcessMainWindowOwner(fv);
                // The dialog result is ignored, so the node is never refreshed, whether the user
                // confirms or cancels.
                fv.ShowDialog();
            }
            catch (Exception e)
            {
                // Logs the message only; the exception does not escape the handler.
                Log.FullLog($"{nameof(AddWebApplicationComponentsCommand)}.{MethodBase.GetCurrentMethod().Name} error. " + e.Message);

            }
        }

        public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;

        public TreeItemTypes SupportedItemTypes => TreeItemTypes.WebApplication;
        /// <summary>
        /// EmptyMask asks the host for no base permission. The runtime check in
        /// CanAddWebApplicationComponents decides enablement alone.
        /// </summary>
        public BasePermissions RequiredPermissions => BasePermissions.EmptyMask;
        public bool ExplicitlyDisabled => false;
        public IExternalTreeCommand Command => this;
        public System.Windows.Input.CanExecuteRoutedEventHandler CommandCanExecute => OnCommandCanExecute;
        public System.Windows.Input.ExecutedRoutedEventHandler CommandExecuted => OnCommandExecuted;

        /// <summary>
        /// With no anchors or children, this command is a leaf with default Before placement.
        /// </summary>
        public string InsertBefore => null;
        public string InsertAt => null;
        public InsertPosition InsertPosition => InsertPosition.Before;
        public IEnumerable<IExternalTreeCommandDefinition> Children => Enumerable.Empty<IExternalTreeCommandDefinition>();
        public string InsertParent => null;
        #endregion

        /// <summary>
        /// Forwards IDMFCommand's name, text and gestures to the base routed command.
        /// </summary>
        string IDMFCommand.Name => base.Name;
        string IDMFCommand.Text { get => base.Text; set => base.Text = value; }
        System.Windows.Input.InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;
    }
}
