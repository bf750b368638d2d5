/*
 * Adds an Export Configuration tree command for site collection, site and library nodes that opens
 * an ExportView for the selected item. Unlike the component commands, it uses no menu context: its
 * title and policy setting name are literals. Enablement uses a per-user, per-node cache key and
 * defers a CSOM ManagePermissions check on the node path to the base class's cached lookup.
 * Execution validates the tree, shows the dialog modally and logs any exception instead of
 * rethrowing it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Extensions.Commands;
using RallaVik.DMF.Interop.Cache;
using Microsoft.SharePoint.Client;
using BasePermissions = RallaVik.DMF.Extensibility.BasePermissions;
using RallaVik.Solutions.Provisioning.Internal;
using RallaVik.Solutions.Provisioning.View;
using System.Windows.Controls;
using RallaVik.Solutions.Provisioning.Helpers;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    public class ExportCommand : DMFRoutedUICommand, IMenuCommand, IExternalTreeCommand
    {
        /// <summary>
        /// Static, so every ExportCommand instance shares this cache.
        /// </summary>
        private static readonly DMFCache s_canExecuteCache = new DMFCache();

        protected override DMFCache CanExecuteCache => s_canExecuteCache;

        public Image Icon { get; }

        /// <summary>
        /// Returns a fixed name rather than reading one from a UIMenuContext.
        /// </summary>
        public string GetPolicySettingName()
        {
            return "ExportConfiguration";
        }

        /// <summary>
        /// The display text and command name are fixed strings, not looked up through
        /// BusinessProcessor.
        /// </summary>
        public ExportCommand() : base("Export Configuration", "ExportCommand", typeof(ExportCommand))
        {
            Icon = TreeViewCommandHelper.GetIcon("Images/DMF_TreeView/SharePoint_16x16.png");
        }

        #region IExternalTreeCommand members

        private void OnCommandCanExecute(object sender, System.Windows.Input.CanExecuteRoutedEventArgs args)
        {
            // If validation fails, CanExecute stays at its WPF default of false.
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeView))
                return;

            var siteUrl = treeView.SelectedItem.Path;

            // Path, item ID and login name joined with '|'. For example, path P, ID 5 and login L
            // give "P|5|L".
            string cacheKey = String.Join("|",
                siteUrl,
                treeView.SelectedItem.ID.ToString(),
                BusinessProcessor.LoginName);

            // The delegate postpones the CSOM call until the base class asks for a value under
            // this key.
            args.CanExecute = CanExecuteWithCache(cacheKey, () => CanExportCommandExecute(siteUrl));
        }

        private bool CanExportCommandExecute(string siteUrl)
        {
            // Even though the host only requires Open, enablement here depends on effective
            // ManagePermissions at the node path.
            return ProvisionCommand.CsomHelper.HasEffectivePermission(siteUrl, PermissionKind.ManagePermissions);
        }

        private void OnCommandExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs args)
        {
            try
            {
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeView))
                    return;

                // ExportView takes only the selected item, with no scope or menu context.
                var exportView = new ExportView(treeView.SelectedItem);
                WindowUtility.SetProcessMainWindowOwner(exportView);
                // The dialog's return value is discarded, and no tree refresh follows an export.
                exportView.ShowDialog();
            }
            catch (Exception e)
            {
                // The log prefix is a literal, not built with nameof or reflection as in the
                // component commands.
                Log.FullLog("ExportCommand.OnCommandExecuted error. " + e.Message);
            }
        }

        public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;

        /// <summary>
        /// Bitwise OR of three flags, so the host offers the command on any of those node types.
        /// </summary>
        public TreeItemTypes SupportedItemTypes => TreeItemTypes.SiteCollection | TreeItemTypes.Site | TreeItemTypes.Library;
        public BasePermissions RequiredPermissions => BasePermissions.Open;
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

        string IDMFCommand.Name => base.Name;
        string IDMFCommand.Text { get => base.Text; set => base.Text = value; }
        System.Windows.Input.InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;
    }
}
