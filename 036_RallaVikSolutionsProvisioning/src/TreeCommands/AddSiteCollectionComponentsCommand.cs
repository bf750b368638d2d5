/*
 * Adds a tree command for site collection nodes that opens the shared FeaturesView dialog with a
 * site-scope provisioning context. Enablement is decided in OnCommandCanExecute, which keys a
 * static cache by node path, node ID and current login. On a miss, the base class can run a CSOM
 * test for ManagePermissions on that same path. Execution validates the tree again, shows the
 * dialog modally and refreshes the node only after a confirmed close. The properties below declare
 * the supported tree modes, the node type and the handler delegates.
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
using RallaVik.Solutions.Provisioning.View;
using RallaVik.Solutions.Provisioning.Internal;
using System.Windows.Controls;
using RallaVik.Solutions.Provisioning.Helpers;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    public class AddSiteCollectionComponentsCommand : DMFRoutedUICommand, IMenuCommand, IExternalTreeCommand
    {
        /// <summary>
        /// One static cache per class: site collection answers never mix with those of the other
        /// component commands, each of which holds its own field.
        /// </summary>
        private static readonly DMFCache s_canExecuteCache = new DMFCache();
        /// <summary>
        /// The menu context fixes SpScope.Site. That scope travels to FeaturesView, and the
        /// context's PolicySettingName is returned by GetPolicySettingName.
        /// </summary>
        private static readonly UIMenuContext s_menuContext = new UIMenuContext(
            "ADD_SITECOLLECTION_FEATURES",
            UIOptionType.Provision,
            SpScope.Site,
            "Add Site Collection Components",
            "AddSiteCollection");

        protected override DMFCache CanExecuteCache => s_canExecuteCache;

        public Image Icon { get; }

        public string GetPolicySettingName()
        {
            return s_menuContext.PolicySettingName;
        }

        /// <summary>
        /// The base constructor receives the title from BusinessProcessor's menu response, plus
        /// this type's name and Type for routed-command registration.
        /// </summary>
        public AddSiteCollectionComponentsCommand() : base(BusinessProcessor.GetMenuResponse(s_menuContext).GetTitle(), nameof(AddSiteCollectionComponentsCommand), typeof(AddSiteCollectionComponentsCommand))
        {
            Icon = TreeViewCommandHelper.GetIcon("Images/DMF_TreeView/SharePoint_16x16.png");
        }

        #region IExternalTreeCommand members

        private void OnCommandCanExecute(object sender, System.Windows.Input.CanExecuteRoutedEventArgs args)
        {
            // A failed validation exits early, leaving CanExecute at its WPF default of false.
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeView))
                return;

            var siteCollectionUrl = treeView.SelectedItem.Path;

            // Example key: path S, ID 3 and login L produce "S|3|L". Another user or another node
            // gets a separate cached entry.
            string cacheKey = String.Join("|",
                siteCollectionUrl,
                treeView.SelectedItem.ID.ToString(),
                BusinessProcessor.LoginName);

            // The permission check runs on the same path that is used in the key.
            args.CanExecute = CanExecuteWithCache(cacheKey, () => CanAddSiteCollectionComponentsExecute(siteCollectionUrl));
        }

        private bool CanAddSiteCollectionComponentsExecute(string siteCollectionUrl)
        {
            // Asks CSOM whether the current user effectively holds ManagePermissions on the given
            // URL, and returns that boolean.
            return ProvisionCommand.CsomHelper.HasEffectivePermission(siteCollectionUrl, PermissionKind.ManagePermissions);
        }

        private void OnCommandExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs args)
        {
            try
            {
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeView))
                    return;

                var fv = new FeaturesView(s_menuContext, treeView.SelectedItem);
                WindowUtility.SetProcessMainWindowOwner(fv);

                // A null or false result, meaning closed or cancelled, skips the refresh; true
                // reloads the selected item.
                var dialogResult = fv.ShowDialog();
                if (dialogResult.HasValue && dialogResult.Value)
                {
                    treeView.RefreshSelectedItem();
                }
            }
            catch (Exception e)
            {
                // Any failure, including in dialog construction, ends here as a single log line
                // with the exception message.
                Log.FullLog($"{nameof(AddSiteCollectionComponentsCommand)}.{MethodBase.GetCurrentMethod().Name} error. " + e.Message);
            }
        }

        public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;

        /// <summary>
        /// Limits the command to site collection nodes. ExportCommand, by contrast, combines
        /// several node types with a bitwise OR.
        /// </summary>
        public TreeItemTypes SupportedItemTypes => TreeItemTypes.SiteCollection;
        public BasePermissions RequiredPermissions => BasePermissions.ManageLists;
        public bool ExplicitlyDisabled => false;
        public IExternalTreeCommand Command => this;
        public System.Windows.Input.CanExecuteRoutedEventHandler CommandCanExecute => OnCommandCanExecute;
        public System.Windows.Input.ExecutedRoutedEventHandler CommandExecuted => OnCommandExecuted;
        public string InsertBefore => null;
        public string InsertAt  => null;
        public InsertPosition InsertPosition => InsertPosition.Before;
        public IEnumerable<IExternalTreeCommandDefinition> Children => Enumerable.Empty<IExternalTreeCommandDefinition>();
        public string InsertParent => null;
        #endregion

        /// <summary>
        /// Routes IDMFCommand's name, text and gesture accessors to the inherited
        /// DMFRoutedUICommand members.
        /// </summary>
        string IDMFCommand.Name => base.Name;
        string IDMFCommand.Text { get => base.Text; set => base.Text = value; }
        System.Windows.Input.InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;
    }
}
