namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Windows.Controls;
    using System.Windows.Input;
    using DMF.PnpCore.Domain;
    using DMF.PnpCore.Domain.SP;
    using DMF.PnpCore.Domain.UI;
    using DMF.PnpCore.Helpers;
    using Internal;
    using RallaVik.DMF.Extensibility;
    using RallaVik.DMF.Extensibility.Commands;
    using Domain;
    using Helpers;
    using View;

    /// <summary>
    /// Represents the structure of the AddSiteCollectionFeatures entity.
    /// </summary>
    /// <seealso cref="System.Windows.Input.RoutedUICommand" />
    /// <seealso cref="IMenuCommand" />
    /// <seealso cref="IDMFTreeCommand" />
    /// <seealso cref="ICommand" />
    /// <seealso cref="IExternalTreeCommandDefinition" />
    [SuppressMessage("ReSharper", "BadEventUsage")]
    public class AddSiteCollectionFeatures : RoutedUICommand, IMenuCommand, IExternalTreeCommand, IExternalTreeCommandDefinition
    {
        /// <summary>
        /// Static because the base constructor call reads it for the title, before any instance
        /// field exists. The Site scope here means the site collection.
        /// </summary>
        private static readonly UIMenuContext MenuContext = new UIMenuContext(
            "ADD_SITECOLLECTION_FEATURES",
            UIOptionType.Command,
            SpScope.Site,
            "Add Site Collection Components",
            "AddSiteCollection");

        /// <summary>
        /// Gets the icon.
        /// </summary>
        /// <value>
        /// The icon.
        /// </value>
        public Image Icon { get; private set; }

        /// <summary>
        /// Gets the name of the policy setting.
        /// </summary>
        /// <returns></returns>
        public string GetPolicySettingName()
        {
            // The policy setting name comes from the shared menu context, so every instance
            // reports the same name.
            return MenuContext.PolicySettingName;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="AddSiteCollectionFeatures"/> class.
        /// </summary>
        public AddSiteCollectionFeatures() : base(
            BusinessProcessor.GetMenuResponse(MenuContext).GetTitle(),
            "AddSiteCollectionFeatures",
            typeof(AddSiteCollectionFeatures))
        {
            // The icon is loaded once per instance, at construction.
            Icon = TreeViewCommandHelper.GetIcon("Images/DMF_TreeView/SharePoint_16x16.png");

            // Runs at construction, so the protocol setting is in place before either handler can
            // contact SharePoint.
            TreeViewCommandHelper.SetSecurityProtocol();
        }

        /// <summary>
        /// Called when [command can execute].
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="args">The <see cref="CanExecuteRoutedEventArgs"/> instance containing the event data.</param>
        private void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            // When the arguments do not check out, CanExecute keeps its WPF default of false and
            // the entry stays disabled.
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeViewProxy))
            {
                return;
            }
            
            // A site collection is identified by its Path here, not by a web URL as the library
            // command does.
            args.CanExecute = PermissionChecker.CanExecute(treeViewProxy.SelectedItem.Path, treeViewProxy.SelectedItem.ID);
        }

        /// <summary>
        /// Called when [command executed].
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="args">The <see cref="ExecutedRoutedEventArgs"/> instance containing the event data.</param>
        private void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            // Every failure is caught here so that a command error never escapes into routed event
            // handling.
            try
            {
                // The check runs again because Executed can be raised without a fresh CanExecute
                // pass.
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeViewProxy))
                {
                    return;
                }

                var featuresView = new FeaturesView(MenuContext, treeViewProxy.SelectedItem);

                // ShowDialog blocks until the dialog closes, so the owner must be set before it.
                WindowUtility.SetProcessMainWindowOwner(featuresView);

                var dialogResult = featuresView.ShowDialog();

                // Null or false from ShowDialog means the dialog was cancelled, and in that case
                // the tree is not refreshed.
                if (dialogResult.HasValue && dialogResult.Value)
                {
                    // Only the selected node is reloaded, so that the new components show up.
                    treeViewProxy.RefreshSelectedItem();
                }
            }
            catch (Exception exception)
            {
                // Only the message is logged, without the stack trace. The user is not told that
                // the command failed.
                Log.FullLog("AddSiteCollectionFeatures.OnCommandExecuted error. " + exception.Message);
            }
        }

        /// <summary>
        /// The modes in which the command is available.
        /// </summary>
        public TreeModes AvailableInModes
        {
            get { return TreeModes.SharePoint | TreeModes.Favourites; }
        }

        /// <summary>
        /// The item types that the command supports.
        /// </summary>
        public TreeItemTypes SupportedItemTypes
        {
            // Limited to site collection nodes, which matches the Site scope in the menu context.
            get { return TreeItemTypes.SiteCollection; }
        }

        /// <summary>
        /// The permissions required for this command to be enabled. A combination of multiple permissions can be specified by using the or (|) operator.
        /// </summary>
        public BasePermissions RequiredPermissions
        {
            // The tree requires Manage Lists before it offers this entry, and CanExecute is
            // checked on top of that.
            get { return BasePermissions.ManageLists; }
        }

        /// <summary>
        /// If true, the command will never show regardless of any settings.
        /// </summary>
        public bool ExplicitlyDisabled
        {
            get { return false; }
        }

        /// <summary>
        /// Command to execute.
        /// </summary>
        public IExternalTreeCommand Command { get { return this; } }

        /// <summary>
        /// Gets the can execute event handler.
        /// </summary>
        /// <value>
        /// The can execute event handler.
        /// </value>
        public CanExecuteRoutedEventHandler CommandCanExecute
        {
            get { return OnCommandCanExecute; }
        }

        /// <summary>
        /// Gets the command executed event handler.
        /// </summary>
        /// <value>
        /// The command executed event handler.
        /// </value>
        public ExecutedRoutedEventHandler CommandExecuted
        {
            get { return OnCommandExecuted; }
        }

        /// <summary>
        /// The name of the command to insert this command before (or null)
        /// </summary>
        public string InsertBefore
        {
            get { return null; }
        }

        /// <summary>
        /// The name of the command to insert this command at. This essentially means that the command should
        /// replace the other command.
        /// </summary>
        public string InsertAt
        {
            get { return null; }
        }

        /// <summary>
        /// The position associated with insertbefore
        /// </summary>
        public InsertPosition InsertPosition
        {
            // Before has no effect while InsertBefore returns null.
            get { return InsertPosition.Before; }
        }

        /// <summary>
        /// Child commands (or an empty enumerable) in the order you wish them to be displayed
        /// </summary>
        public System.Collections.Generic.IEnumerable<IExternalTreeCommandDefinition> Children
        {
            get { return System.Linq.Enumerable.Empty<IExternalTreeCommandDefinition>(); }
        }

        /// <summary>
        /// Name of the command to make this command a child of.
        /// </summary>
        public string InsertParent
        {
            get { return null; }
        }

        /// <summary>
        /// Gets the name.
        /// </summary>
        /// <value>The name.</value>
        string IDMFCommand.Name
        {
            get { return Name; }
        }

        /// <summary>
        /// Gets or sets the text.
        /// </summary>
        /// <value>The text.</value>
        string IDMFCommand.Text
        {
            get { return Text; }
            set { Text = value; }
        }

        /// <summary>
        /// Gets the input gestures.
        /// </summary>
        /// <value>The input gestures.</value>
        InputGestureCollection IDMFCommand.InputGestures
        {
            get { return InputGestures; }
        }
    }
}
