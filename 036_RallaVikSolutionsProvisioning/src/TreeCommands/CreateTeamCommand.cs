/*
 * Adds a menu command on web application and hub-site nodes that creates a team through a dialog,
 * with the option to create more. The command is enabled only for Office 365 SharePoint URLs that
 * are not OneDrive. That result is cached per web-app URL and login, and deciding it takes no
 * server call. On execution it opens the team dialog, then a success prompt that can navigate to
 * the new team's site or recurse into the same flow. Unlike site collection creation, no account
 * alignment runs first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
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
    /// The static cache and menu context are shared by every instance of this command.
    /// </summary>
    public class CreateTeamCommand : DMFRoutedUICommand, IMenuCommand
    {
        // ===============================
        // Public / Interface
        // ===============================

        protected override DMFCache CanExecuteCache => s_canExecuteCache;

        public Image Icon { get; }

        /// <summary>
        /// Returns the policy name held by the static menu context.
        /// </summary>
        public string GetPolicySettingName()
        {
            return s_menuContext.PolicySettingName;
        }

        public CreateTeamCommand()
            : base(BusinessProcessor.GetMenuResponse(s_menuContext).GetTitle(), nameof(CreateTeamCommand), typeof(CreateTeamCommand))
        {
            // The icon is resolved once, at construction.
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

            // Without a resolvable web-app item the handler returns, leaving CanExecute false.
            if (!TreeViewCommandHelper.TryGetWebAppItem(treeView, out IDMFTreeViewItem webAppItem))
                return;

            var webAppUrl = webAppItem.Path;

            // The key omits the item ID, so all nodes under one web application share a single
            // cached result per login, for example "URL|u".
            var cacheKey = string.Join("|", webAppUrl, BusinessProcessor.LoginName);
            // The evaluation goes through the base cache, although the check itself is a pure URL
            // test.
            args.CanExecute = CanExecuteWithCache(
                cacheKey,
                () => CanCreateTeamExecute(webAppUrl));
        }

        /// <summary>
        /// The decision rests only on the URL form: true for Office 365 SharePoint, false for
        /// OneDrive or any other host.
        /// </summary>
        private static bool CanCreateTeamExecute(string webAppUrl)
        {
            // Teams site creation is supported for M365 SharePoint/Team sites, not OneDrive personal sites.
            return SharePointHelper.IsOffice365SharePoint(webAppUrl) && !SharePointHelper.IsOffice365OneDrive(webAppUrl);
        }

        /// <summary>
        /// This async void handler catches its own exceptions, since no caller awaits it.
        /// </summary>
        private static async void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                // ReSharper disable once InconsistentNaming
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out IDMFTreeView treeView))
                    return;

                // The web-app node is resolved again here rather than reused from CanExecute.
                if (!TreeViewCommandHelper.TryGetWebAppItem(treeView, out IDMFTreeViewItem webAppItem))
                    return;

                // The hub URL is read once and passed unchanged into every loop iteration.
                var hubSiteUrl = TreeViewCommandHelper.GetHubSiteUrl(treeView);

                await CreateTeamLoopAsync(webAppItem, hubSiteUrl);
            }
            catch (Exception ex)
            {
                Log.FullLog($"{nameof(CreateTeamCommand)}.{MethodBase.GetCurrentMethod()?.Name ?? "OnCommandExecuted"} error. {ex.Message}");
            }
        }

        // ===============================
        // Flow
        // ===============================

        private static async System.Threading.Tasks.Task CreateTeamLoopAsync(IDMFTreeViewItem webAppItem, string hubSiteUrl)
        {
            // Each iteration builds a new TeamsView, so a repeated creation starts empty.
            var createTeamView = new TeamsView(s_menuContext, webAppItem, hubSiteUrl);
            // The owner is the process main window, so recursive iterations also get an owner
            // without routed args.
            WindowUtility.SetProcessMainWindowOwner(createTeamView);

            // Set before ShowDialog, which blocks until the window closes.
            createTeamView.tvm.WebAppUrl = webAppItem.Path;
            var createTeamResult = createTeamView.ShowDialog();

            // False or null from the dialog ends the flow without a prompt.
            if (!createTeamResult.HasValue || !createTeamResult.Value)
            {
                return;
            }

            var url = createTeamView.tvm?.CreatedTeamUrl;

            // A blank team URL is logged as a warning and ends the flow.
            if (string.IsNullOrWhiteSpace(url))
            {
                Logging.LogWarning($"{MethodBase.GetCurrentMethod()?.Name ?? "CreateTeamLoopAsync"} - url is empty!");
                return;
            }

            // The prompt shows the team's display name taken from the dialog's view model.
            var successDialog = new SuccessfulCreationPromptDialog(SuccessfulCreationPromptDialog.CreationType.Team,
                                                                   createTeamView.tvm.DisplayName);
            WindowUtility.SetProcessMainWindowOwner(successDialog);
            successDialog.ShowDialog();

            var response = successDialog.Result;

            // Any other prompt response ends the flow.
            switch (response)
            {
                case SuccessfulCreationPromptDialog.Response.NavigateToLocation:
                    NavigateToNewSite(url);
                    break;
                case SuccessfulCreationPromptDialog.Response.CreateAnother:
                    // Each "create another" nests another awaited call with the same node and hub
                    // URL until the user stops.
                    await CreateTeamLoopAsync(webAppItem, hubSiteUrl);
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

        /// <summary>
        /// Hub-site nodes are offered too; their hub URL reaches the dialog through GetHubSiteUrl.
        /// </summary>
        public TreeItemTypes SupportedItemTypes => TreeItemTypes.WebApplication | TreeItemTypes.HubSite;

        /// <summary>
        /// With an empty mask, availability depends only on the URL check in CanExecute.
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
        // Fields
        // ===============================

        private static readonly DMFCache s_canExecuteCache = new DMFCache();

        // ReSharper disable once InconsistentNaming
        private static readonly UIMenuContext s_menuContext = new UIMenuContext(
            "CREATE_TEAM",
            UIOptionType.Simple,
            SpScope.SiteCollection,
            "New Team",
            "NewTeam");

        // ===============================
        // Interface Members
        // ===============================

        string IDMFCommand.Name => base.Name;

        /// <summary>
        /// The explicit interface text accessors forward reads and writes to the base command.
        /// </summary>
        string IDMFCommand.Text
        {
            get => base.Text;
            set => base.Text = value;
        }

        InputGestureCollection IDMFCommand.InputGestures => base.InputGestures;
    }
}
