/*
 * Adds a tree command for document library nodes that opens a FeaturesView dialog at list scope.
 * WPF calls OnCommandCanExecute to decide whether the command is enabled. That handler builds a
 * per-user key and asks the base class for a cached answer, supplying a CSOM check for
 * ManagePermissions on the library's web. OnCommandExecuted shows the dialog modally and refreshes
 * the selected item only if the user confirms. The remaining properties tell the host tree where
 * the command applies and which handlers to wire up.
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
using RallaVik.Solutions.Provisioning.Internal;
using RallaVik.Solutions.Provisioning.View;
using System.Windows.Controls;
using RallaVik.Solutions.Provisioning.Helpers;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    public class AddLibraryComponentsCommand : DMFRoutedUICommand, IMenuCommand, IExternalTreeCommand
    {
        /// <summary>
        /// Static, so every instance of this class shares one cache. It is exposed through
        /// CanExecuteCache for the base class's cached lookups.
        /// </summary>
        private static readonly DMFCache s_canExecuteCache = new DMFCache();
        /// <summary>
        /// Initialized once per type, before the first instance is built. It supplies the
        /// constructor's title, the policy setting name and the context passed to FeaturesView.
        /// </summary>
        private static readonly UIMenuContext s_menuContext = new UIMenuContext(
            "ADD_LIBRARY_FEATURES",
            UIOptionType.Provision,
            SpScope.List,
            "Add Library Components",
            "AddLibrary");

        protected override DMFCache CanExecuteCache => s_canExecuteCache;

        public Image Icon { get; }

        public string GetPolicySettingName()
        {
            return s_menuContext.PolicySettingName;
        }

        /// <summary>
        /// The visible title is resolved at construction from the menu response for s_menuContext
        /// rather than written here.
        /// </summary>
        public AddLibraryComponentsCommand() : base(BusinessProcessor.GetMenuResponse(s_menuContext).GetTitle(), nameof(AddLibraryComponentsCommand), typeof(AddLibraryComponentsCommand))
        {
            Icon = TreeViewCommandHelper.GetIcon("Images/DMF_TreeView/ListCreateDocumentLibrary_16x16.png");
        }

        #region IExternalTreeCommand members

        private void OnCommandCanExecute(object sender, System.Windows.Input.CanExecuteRoutedEventArgs args)
        {
            // If validation fails, the handler returns without setting args.CanExecute, which WPF
            // leaves false, so the command stays disabled.
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeView))
                return;

            var libraryUrl = treeView.SelectedItem.Path;
            var siteUrl = treeView.SelectedItem.WebUrl;

            // The key joins the library path, item ID and login name with '|'. For example, path
            // P, ID 7 and login L give "P|7|L", so answers are kept per library and per user.
            string cacheKey = String.Join("|",
                libraryUrl,
                treeView.SelectedItem.ID.ToString(),
                BusinessProcessor.LoginName);

            // The lambda defers the permission call until CanExecuteWithCache invokes it. The
            // check runs against WebUrl, while the key uses the library's own path.
            args.CanExecute = CanExecuteWithCache(cacheKey, () => CanAddLibraryComponentsExecute(siteUrl));
        }

        private bool CanAddLibraryComponentsExecute(string siteUrl)
        {
            return ProvisionCommand.CsomHelper.HasEffectivePermission(siteUrl, PermissionKind.ManagePermissions);
        }

        private void OnCommandExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs args)
        {
            try
            {
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeView))
                    return;

                var fv = new FeaturesView(s_menuContext, treeView.SelectedItem);
                WindowUtility.SetProcessMainWindowOwner(fv);

                // ShowDialog blocks until the window closes and returns bool?. Only an explicit
                // true refreshes the node; false or null leave the tree unchanged.
                var dialogResult = fv.ShowDialog();
                if (dialogResult.HasValue && dialogResult.Value)
                {
                    treeView.RefreshSelectedItem();
                }
            }
            catch (Exception e)
            {
                // Only the message is logged, not the stack trace, and the exception is not
                // rethrown to the routed-command caller.
                Log.FullLog($"{nameof(AddLibraryComponentsCommand)}.{MethodBase.GetCurrentMethod().Name} error. " + e.Message);
            }
        }

        public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;

        public TreeItemTypes SupportedItemTypes => TreeItemTypes.Library;
        public BasePermissions RequiredPermissions => BasePermissions.ManageLists;
        public bool ExplicitlyDisabled => false;
        public IExternalTreeCommand Command => this;
        public System.Windows.Input.CanExecuteRoutedEventHandler CommandCanExecute => OnCommandCanExecute;
        public System.Windows.Input.ExecutedRoutedEventHandler CommandExecuted => OnCommandExecuted;
        /// <summary>
        /// No anchor names and no children, so the host receives a leaf command whose only
        /// placement hint is Before.
        /// </summary>
        public string InsertBefore => null;
        public string InsertAt  => null;
        public InsertPosition InsertPosition => InsertPosition.Before;
        public IEnumerable<IExternalTreeCommandDefinition> Children => Enumerable.Empty<IExternalTreeCommandDefinition>();
        public string InsertParent => null;
        #endregion

        /// <summary>
        /// These explicit IDMFCommand members forward to the routed command's own name, text and
        /// input gestures.
        /// </summary>
        string IDMFCommand.Name => base.Name;
        string IDMFCommand.Text { get => base.Text; set => base.Text = value; }
        System.Windows.Input.InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;
    }
}
