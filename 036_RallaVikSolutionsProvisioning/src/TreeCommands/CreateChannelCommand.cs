/*
 * Adds a tree-view menu command that opens a channel-creation dialog for a selected SharePoint
 * site collection. When the dialog succeeds, the command refreshes the node and navigates to the
 * new channel's URL. The enabled check first drops non-Office 365 and OneDrive URLs cheaply,
 * before any cache lookup. It then hands a Teams-site and ManageLists permission check to the base
 * class's cached evaluation, keyed per URL, item ID and login name. The static menu context
 * supplies the title, the policy setting name and the dialog's context. The registration
 * properties tell the host in which modes and on which node types the command appears.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Extensions.Commands;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Cache;
using RallaVik.DMF.Interop.Types;
using RallaVik.DMF.PnpCore.Domain;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Helpers;
using RallaVik.Solutions.Provisioning.Internal;
using RallaVik.Solutions.Provisioning.View;
using RallaVik.Solutions.Provisioning.ViewModel;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    /// <summary>
    /// Cache and menu context are static fields, so every instance of this command shares the same
    /// cached CanExecute results and menu settings.
    /// </summary>
    public class CreateChannelCommand : DMFRoutedUICommand, IMenuCommand
    {
        // ===============================
        // Public / Interface
        // ===============================

        protected override DMFCache CanExecuteCache => s_canExecuteCache;

        public Image Icon { get; }

        /// <summary>
        /// The policy name comes from the shared static menu context, not from the instance.
        /// </summary>
        public string GetPolicySettingName()
        {
            return s_menuContext.PolicySettingName;
        }

        /// <summary>
        /// Static field initialisers run before any instance constructor, so s_menuContext is ready
        /// when the base call resolves the menu title from it.
        /// </summary>
        public CreateChannelCommand()
            : base(BusinessProcessor.GetMenuResponse(s_menuContext).GetTitle(), nameof(CreateChannelCommand), typeof(CreateChannelCommand))
        {
            // ReSharper disable once StringLiteralTypo
            Icon = TreeViewCommandHelper.GetIcon("Images/Teams_16x16.png");
        }

        // ===============================
        // Command Handlers
        // ===============================

        private void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            // ReSharper disable once InconsistentNaming
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out IDMFTreeView treeView))
                return;

            // The selected node's Path is treated as the site collection URL.
            var siteCollectionUrl = treeView.SelectedItem.Path;

            // Returning here leaves args.CanExecute at its WPF default of false, so these URLs are
            // disabled without a network call and without a cache entry.
            if (!SharePointHelper.IsOffice365SharePoint  (siteCollectionUrl) ||
                 SharePointHelper.IsOffice365OneDrive    (siteCollectionUrl))
                             return;

            // Joins URL, item ID and login with "|", so URL, ID 7 and login "u" give "URL|7|u"; a
            // different user or node never reuses another's result.
            var cacheKey = string.Join("|", siteCollectionUrl, treeView.SelectedItem.ID.ToString(), BusinessProcessor.LoginName);
            // The check is passed as a delegate so the base can reuse a cached result stored under
            // the same key.
            args.CanExecute = CanExecuteWithCache(cacheKey, () => CanCreateChannelExecute(siteCollectionUrl));
        }

        /// <summary>
        /// The &amp;&amp; short-circuits, so the permission query only runs when the site is a
        /// Teams site.
        /// </summary>
        private static bool CanCreateChannelExecute(string siteCollectionUrl)
        {
            return  SharePointHelper.IsMicrosoftTeamsSiteCollection(ProvisionCommand.CsomHelper, siteCollectionUrl) &&
                    ProvisionCommand.CsomHelper.HasEffectivePermission(siteCollectionUrl, Microsoft.SharePoint.Client.PermissionKind.ManageLists);
        }

        /// <summary>
        /// Any exception is caught and logged, so a failure never propagates out of the routed
        /// command.
        /// </summary>
        private static void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                // ReSharper disable once InconsistentNaming
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out IDMFTreeView treeView))
                    return;

                // The trailing slash is trimmed here only; the CanExecute cache key uses the
                // untrimmed path.
                var siteCollectionUrl = treeView.SelectedItem.Path.TrimEnd('/');

                var createChannelView = new ChannelsView(s_menuContext, treeView.SelectedItem);

                WindowUtility.SetOwner(createChannelView, args.Source as DependencyObject);

                createChannelView.cvm.SiteCollectionUrl = siteCollectionUrl;

                // ShowDialog blocks until the window closes and returns a nullable bool.
                var createChannelResult = createChannelView.ShowDialog();

                // Navigation needs both a true dialog result and a non-blank channel URL; a
                // cancel, a null result or an empty URL ends silently.
                if (createChannelResult.HasValue &&
                    createChannelResult.Value &&
                    !string.IsNullOrWhiteSpace(createChannelView.cvm.CreatedChannelUrl))
                {
                    treeView.RefreshSelectedItem();

                    using (var rc = new RemoteCommandManager())
                    {
                        // The owning window handle comes from OriginalSource, while the dialog
                        // owner was taken from Source.
                        var owningWinHandle = (long)WindowUtility.GetWindowHandle(args.OriginalSource as DependencyObject);

                        rc.ExecuteCommand(RallaVik.DMF.Interop.Types.TreeCommands.NavigateToUrl, createChannelView.cvm.CreatedChannelUrl, owningWinHandle);
                    }
                }
            }
            catch (Exception ex)
            {
                // Falls back to the literal handler name if reflection yields no method.
                Log.FullLog($"{nameof(CreateChannelCommand)}.{MethodBase.GetCurrentMethod()?.Name ?? "OnCommandExecuted"} error. {ex.Message}");
            }
        }


        // ===============================
        // UI Registration
        // ===============================

        public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;

        /// <summary>
        /// Limits the command to site collection nodes, matching the URL checks in the CanExecute
        /// handler.
        /// </summary>
        public TreeItemTypes SupportedItemTypes => TreeItemTypes.SiteCollection;

        /// <summary>
        /// The static permission mask mirrors the runtime ManageLists check.
        /// </summary>
        public BasePermissions RequiredPermissions => BasePermissions.ManageLists;

        public bool ExplicitlyDisabled => false;

        public IExternalTreeCommand Command => this;

        public CanExecuteRoutedEventHandler CommandCanExecute => OnCommandCanExecute;

        public ExecutedRoutedEventHandler CommandExecuted => OnCommandExecuted;

        public string InsertBefore => null;

        public string InsertAt => null;

        public InsertPosition InsertPosition => InsertPosition.After;

        public IEnumerable<IExternalTreeCommandDefinition> Children => Enumerable.Empty<IExternalTreeCommandDefinition>();

        public string InsertParent => null;

        // ===============================
        // Fields
        // ===============================

        private static readonly DMFCache s_canExecuteCache = new DMFCache();

        // ReSharper disable once InconsistentNaming
        private static readonly UIMenuContext s_menuContext = new UIMenuContext(
            "CREATE_CHANNEL",
            UIOptionType.Simple,
            SpScope.Web,
            "New Channel",
            "NewChannel");

        // ===============================
        // Interface Members
        // ===============================

        string IDMFCommand.Name => base.Name;

        /// <summary>
        /// Explicit interface members forward straight to the routed command base.
        /// </summary>
        string IDMFCommand.Text
        {
            get => base.Text;
            set => base.Text = value;
        }

        InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;
    }
}
