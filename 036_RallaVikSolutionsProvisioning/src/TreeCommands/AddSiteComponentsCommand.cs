/*
 * Adds a tree command for site (web) nodes that opens FeaturesView with a web-scope provisioning
 * context. OnCommandCanExecute builds a cache key from the node path, node ID and login name. It
 * hands the base class a delegate that checks ManagePermissions through CSOM, so repeated
 * enablement queries can be answered from the static cache. OnCommandExecuted validates the
 * selection again, owns and shows the dialog, and refreshes the node when the dialog returns true.
 * Fixed properties register the command for SharePoint and Favourites modes.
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
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.Solutions.Provisioning.Internal;
using RallaVik.Solutions.Provisioning.View;
using System.Windows.Controls;
using RallaVik.Solutions.Provisioning.Helpers;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    public class AddSiteComponentsCommand : DMFRoutedUICommand, IMenuCommand, IExternalTreeCommand
    {
        /// <summary>
        /// Static and private to this class, so the cache lives as long as the type and all its
        /// instances share it.
        /// </summary>
        private static readonly DMFCache s_canExecuteCache = new DMFCache();
        /// <summary>
        /// SpScope.Web sets the scope FeaturesView works at for this command. The same object also
        /// provides the title and the policy name.
        /// </summary>
        private static readonly UIMenuContext s_menuContext = new UIMenuContext(
            "ADD_SITE_FEATURES",
            UIOptionType.Provision,
            SpScope.Web,
            "Add Site Components",
            "AddSite");

        protected override DMFCache CanExecuteCache => s_canExecuteCache;

        public Image Icon { get; }

        public string GetPolicySettingName()
        {
            return s_menuContext.PolicySettingName;
        }

        /// <summary>
        /// Title lookup happens once per instance, during construction, through BusinessProcessor.
        /// </summary>
        public AddSiteComponentsCommand() : base(BusinessProcessor.GetMenuResponse(s_menuContext).GetTitle(), nameof(AddSiteComponentsCommand), typeof(AddSiteComponentsCommand))
        {
            Icon = TreeViewCommandHelper.GetIcon("Images/DMF_TreeView/SharePoint_16x16.png");
        }

        #region IExternalTreeCommand members

        private void OnCommandCanExecute(object sender, System.Windows.Input.CanExecuteRoutedEventArgs args)
        {
            // The same validation is reused in OnCommandExecuted. Without a usable tree view,
            // neither handler goes further.
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeView))
                return;

            var siteUrl = treeView.SelectedItem.Path;

            // '|' separates the three parts. For example, path W, ID 12 and login L become
            // "W|12|L".
            string cacheKey = String.Join("|",
                siteUrl,
                treeView.SelectedItem.ID.ToString(),
                BusinessProcessor.LoginName);

            // Wrapping the call in a lambda means CSOM is contacted only when CanExecuteWithCache
            // actually invokes it.
            args.CanExecute = CanExecuteWithCache(cacheKey, () => CanAddSiteComponentsExecute(siteUrl));
        }

        private bool CanAddSiteComponentsExecute(string siteUrl)
        {
            return ProvisionCommand.CsomHelper.HasEffectivePermission(siteUrl, PermissionKind.ManagePermissions);
        }

        private void OnCommandExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs args)
        {
            try
            {
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeView))
                    return;

                // FeaturesView receives the menu context and the selected tree item, so the dialog
                // knows both the scope and the target site.
                var fv = new FeaturesView(s_menuContext, treeView.SelectedItem);
                WindowUtility.SetProcessMainWindowOwner(fv);

                var dialogResult = fv.ShowDialog();
                // bool? from ShowDialog: the refresh happens only when it has a value and that
                // value is true.
                if (dialogResult.HasValue && dialogResult.Value)
                {
                    treeView.RefreshSelectedItem();
                }
            }
            catch (Exception e)
            {
                // The method name is read by reflection, so the log line names the handler along
                // with the class.
                Log.FullLog($"{nameof(AddSiteComponentsCommand)}.{MethodBase.GetCurrentMethod().Name} error. " + e.Message);
            }
        }

        public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;

        /// <summary>
        /// Limits the command to site nodes. The menu entry requires ManageLists, while enablement
        /// tests ManagePermissions.
        /// </summary>
        public TreeItemTypes SupportedItemTypes => TreeItemTypes.Site;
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
        /// These explicit interface members expose the inherited routed-command members through
        /// IDMFCommand.
        /// </summary>
        string IDMFCommand.Name => base.Name;
        string IDMFCommand.Text { get => base.Text; set => base.Text = value; }
        System.Windows.Input.InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;
    }
}
