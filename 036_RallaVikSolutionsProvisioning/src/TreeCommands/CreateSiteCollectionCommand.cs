/*
 * Adds a menu command on web application and hub-site nodes that creates Office 365 site
 * collections through a dialog, with the option to create more. Enablement compares the SharePoint
 * and admin-center usernames synchronously and caches the result for 18 seconds on a sliding
 * window, keyed by web-app URL, item ID and login. On execution, the command first makes sure both
 * accounts line up, showing an account-management dialog when they differ or the admin username is
 * unknown. It then opens the site collection dialog, followed by a success prompt. From that
 * prompt the user can navigate to the new site or re-enter the same flow recursively to create
 * another.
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
using AsyncHelper = RallaVik.Solutions.Provisioning.Helpers.AsyncHelper;
using RallaVik.Solutions.Provisioning.Internal;
using RallaVik.Solutions.Provisioning.View;
using RallaVik.Solutions.Provisioning.ViewModel;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    /// <summary>
    /// Shares one static CanExecute cache and menu context across all instances.
    /// </summary>
    public class CreateSiteCollectionCommand : DMFRoutedUICommand, IMenuCommand
    {
        // ===============================
        // Public / Interface
        // ===============================

        protected override DMFCache CanExecuteCache => s_canExecuteCache;

        public Image Icon { get; }

        /// <summary>
        /// Reads the policy name from the shared static menu context.
        /// </summary>
        public string GetPolicySettingName()
        {
            return s_menuContext.PolicySettingName;
        }

        public CreateSiteCollectionCommand()
            : base(BusinessProcessor.GetMenuResponse(s_menuContext).GetTitle(), nameof(CreateSiteCollectionCommand), typeof(CreateSiteCollectionCommand))
        {
            // The icon is loaded once per instance and never replaced.
            Icon = TreeViewCommandHelper.GetIcon("Images/DMF_TreeView/SharePoint_16x16.png");
        }

        // ===============================
        // Command Handlers
        // ===============================

        private void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            // Exceptions are logged and swallowed, leaving CanExecute unset and therefore false.
            try
            {
                // ReSharper disable once InconsistentNaming
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out IDMFTreeView treeView))
                    return;

                // Resolves the web application item for the current selection; without one, the
                // command stays disabled.
                if (!TreeViewCommandHelper.TryGetWebAppItem(treeView, out IDMFTreeViewItem webAppItem))
                    return;

                var webAppUrl = webAppItem.Path;

                // Non-Office 365 or OneDrive URLs return before the cache, with no network call.
                if (!SharePointHelper.IsOffice365SharePoint  (webAppUrl) || 
                     SharePointHelper.IsOffice365OneDrive    (webAppUrl)) 
                                 return;

                // The admin URL is derived here but only used inside the cached evaluation.
                var adminWebAppUrl = SharePointHelper.GetOffice365SharePointAdminUrl(webAppUrl);

                // Cache only what truly invalidates
                var cacheKey = string.Join("|",
                                           webAppUrl,
                                           treeView.SelectedItem.ID.ToString(),
                                           BusinessProcessor.LoginName);

                // Slight time-based caching to reduce chatter
                args.CanExecute = CanExecuteWithCache(cacheKey,
                                                      () => CanCreateSiteCollectionExecute(webAppUrl, adminWebAppUrl),
                                                      new System.Runtime.Caching.CacheItemPolicy
                                                      {
                                                          SlidingExpiration = TimeSpan.FromSeconds(18)
                                                      });
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        /// <summary>
        /// Outcomes: no SharePoint username gives false, no admin username gives true, tenant
        /// access gives true, and otherwise it is true only when the names differ. So "a"/"b"
        /// yields true, while "a"/"a" without tenant access yields false.
        /// </summary>
        private static bool CanCreateSiteCollectionExecute(string webAppUrl, string adminWebAppUrl)
        {
            try
            {
                // RunSync blocks the CanExecute call on the async lookup; the 18-second sliding
                // cache limits how often this runs.
                var spUsername = AsyncHelper.RunSync(() => CommandUtility.GetUsernameAsync(webAppUrl));
                if (spUsername == null)
                    return false;

                var tenancyUsername = AsyncHelper.RunSync(() => CommandUtility.GetUsernameAsync(adminWebAppUrl));

                // If tenancy username can't be resolved, allow operation (SharePoint will enforce).
                if (tenancyUsername == null)
                    return true;

                // If current user has tenant access -> allow.
                if (CommandUtility.UserCanAccessTenant(adminWebAppUrl))
                    return true;

                // If usernames differ, allow so the accounts can be aligned on execution.
                return !spUsername.Equals(tenancyUsername);
            }
            catch (Exception ex)
            {
                // Any lookup failure disables the command rather than enabling it.
                Logging.LogError(ex);
                return false;
            }
        }

        /// <summary>
        /// As an async void handler, nothing awaits it, so the surrounding try is the only place
        /// exceptions after an await are caught.
        /// </summary>
        private static async void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                // ReSharper disable once InconsistentNaming
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out IDMFTreeView treeView))
                    return;

                // The web-app node is resolved again because execution can differ from the last
                // CanExecute evaluation.
                if (!TreeViewCommandHelper.TryGetWebAppItem(treeView, out IDMFTreeViewItem webAppItem))
                    return;

                // If accounts don't match, fix accounts BEFORE opening SC view.
                if (!await HasOffice365TenantAccessAsync(webAppItem.Path))
                    return;

                // The hub URL is taken once and reused by every iteration of the creation loop.
                var hubSiteUrl = TreeViewCommandHelper.GetHubSiteUrl(treeView);

                await CreateSiteCollectionLoopAsync(webAppItem, hubSiteUrl);
            }
            catch (Exception ex)
            {
                Log.FullLog($"{nameof(CreateSiteCollectionCommand)}.{MethodBase.GetCurrentMethod()?.Name ?? "OnCommandExecuted"} error. {ex.Message}");
            }
        }

        // ===============================
        // Flow
        // ===============================

        private static async System.Threading.Tasks.Task CreateSiteCollectionLoopAsync(IDMFTreeViewItem webAppItem, string hubSiteUrl)
        {
            // A fresh view is built per iteration, so a repeated creation starts from an empty
            // form.
            var createSiteCollectionView = new SiteCollectionView(s_menuContext, webAppItem, hubSiteUrl);
            // The owner is the process main window rather than the command source, so the
            // recursive calls that have no routed args still get an owner.
            WindowUtility.SetProcessMainWindowOwner(createSiteCollectionView);

            // Set before ShowDialog, because the call blocks until the window closes.
            createSiteCollectionView.mvvm.WebAppUrl = webAppItem.Path;
            var createSiteCollectionResult = createSiteCollectionView.ShowDialog();

            // A cancelled or closed dialog (false or null) ends the flow with no prompt.
            if (!createSiteCollectionResult.HasValue || !createSiteCollectionResult.Value)
            {
                return;
            }

            var url = createSiteCollectionView.mvvm?.CreatedSiteCollectionUrl;

            if (string.IsNullOrWhiteSpace(url))
            {
                // An empty created URL is only logged as a warning; no prompt or navigation
                // follows.
                Logging.LogWarning($"{MethodBase.GetCurrentMethod()?.Name ?? "CreateSiteCollectionLoopAsync"} - url is empty!");
                return;
            }

            // The prompt shows the title entered in the site collection dialog.
            var successDialog = new SuccessfulCreationPromptDialog(SuccessfulCreationPromptDialog.CreationType.SiteCollection,
                                                                   createSiteCollectionView.mvvm.Title);
            WindowUtility.SetProcessMainWindowOwner(successDialog);
            successDialog.ShowDialog();

            var response = successDialog.Result;

            // Any response other than these two ends the flow.
            switch (response)
            {
                case SuccessfulCreationPromptDialog.Response.NavigateToLocation:
                    NavigateToNewSite(url);
                    break;
                case SuccessfulCreationPromptDialog.Response.CreateAnother:
                    // Each "create another" nests another awaited call with the same node and hub
                    // URL; the chain ends when the user cancels or picks anything else.
                    await CreateSiteCollectionLoopAsync(webAppItem, hubSiteUrl);
                    break;
            }
        }

        /// <summary>
        /// Navigation is sent without an owning window handle.
        /// </summary>
        private static void NavigateToNewSite(string siteUrl)
        {
            using (var rc = new RemoteCommandManager())
                rc.ExecuteCommand(RallaVik.DMF.Interop.Types.TreeCommands.NavigateToUrl, siteUrl);
        }

        // ===============================
        // UI Registration
        // ===============================

        public TreeModes AvailableInModes => TreeModes.SharePoint;

        public TreeItemTypes SupportedItemTypes => TreeItemTypes.WebApplication | TreeItemTypes.HubSite;

        /// <summary>
        /// An empty mask sets no static permission requirement; gating happens only in the
        /// CanExecute handler.
        /// </summary>
        public BasePermissions RequiredPermissions => RallaVik.DMF.Extensibility.BasePermissions.EmptyMask;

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
        // Office365 Account / Permissions
        // ===============================

        private static async System.Threading.Tasks.Task<bool> HasOffice365TenantAccessAsync(string webAppUrl)
        {
            // Non-Office 365 or OneDrive URLs stop execution silently with false.
            if (!SharePointHelper.IsOffice365SharePoint(webAppUrl) || SharePointHelper.IsOffice365OneDrive(webAppUrl))
                return false;

            var spUsername = await CommandUtility.GetUsernameAsync(webAppUrl);
            if (spUsername == null)
                return false;

            var tenancyUrl = SharePointHelper.GetOffice365SharePointAdminUrl(webAppUrl);
            // A null admin username counts as not aligned in the check below.
            var tenancyUsername = await CommandUtility.GetUsernameAsync(tenancyUrl);

            // If the tenancy username is unknown or differs, prompt to align accounts first.
            if (tenancyUsername == null || !spUsername.Equals(tenancyUsername))
            {
                // The view fetches both usernames again itself before building the server list.
                var dmv = await CreateAccountManagementViewAsync(webAppUrl, tenancyUrl);
                var result = dmv.ShowDialog();

                // The view model is disposed after the dialog closes, whatever the result.
                dmv.amvm.Dispose();
                // Only an explicit false cancels; a null result falls through, so null or true
                // both return true.
                if (result.HasValue && !result.Value)
                    return false;
            }

            return true;
        }

        private static async System.Threading.Tasks.Task<AccountManagementView> CreateAccountManagementViewAsync(string webAppUrl, string adminWebAppUrl)
        {
            // Both URLs are stored without a trailing slash.
            webAppUrl = webAppUrl.TrimEnd('/');
            adminWebAppUrl = adminWebAppUrl.TrimEnd('/');

            // Either username may be null and is passed to its Server as is.
            var spUsername = await CommandUtility.GetUsernameAsync(webAppUrl);
            var tenancyUsername = await CommandUtility.GetUsernameAsync(adminWebAppUrl);

            // ReSharper disable once InconsistentNaming
            var servers = new[]
            {
                new Server("SharePoint", webAppUrl, spUsername),
                new Server("SharePoint Admin Center", adminWebAppUrl, tenancyUsername)
            };

            var dmv = new AccountManagementView(servers);
            WindowUtility.SetProcessMainWindowOwner(dmv);

            // The view model is configured after construction and before the caller shows the
            // dialog.
            dmv.amvm.ViewTitle = "Align Accounts";
            dmv.amvm.AdminWebAppUrl = adminWebAppUrl;
            // Servers gets a new ObservableCollection copied from the same array given to the
            // constructor.
            dmv.amvm.Servers = new System.Collections.ObjectModel.ObservableCollection<Server>(servers);

            return dmv;
        }

        // ===============================
        // Fields
        // ===============================

        private static readonly DMFCache s_canExecuteCache = new DMFCache();

        // ReSharper disable once InconsistentNaming
        private static readonly UIMenuContext s_menuContext = new UIMenuContext(
            "CREATE_SITECOLLECTION",
            UIOptionType.Simple,
            SpScope.SiteCollection,
            "New Site Collection",
            "NewSiteCollection");

        // ===============================
        // Interface Members
        // ===============================

        string IDMFCommand.Name => base.Name;

        string IDMFCommand.Text
        {
            get => base.Text;
            set => base.Text = value;
        }

        InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;
    }
}
