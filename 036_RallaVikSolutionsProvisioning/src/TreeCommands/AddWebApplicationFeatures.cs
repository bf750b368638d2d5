namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    using System;
    using System.Linq;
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
    /// Represents the structure of the AddWebApplicationFeatures entity.
    /// </summary>
    /// <seealso cref="System.Windows.Input.RoutedUICommand" />
    /// <seealso cref="IMenuCommand" />
    /// <seealso cref="IExternalTreeCommand" />
    /// <seealso cref="ICommand" />
    /// <seealso cref="IExternalTreeCommandDefinition" />
    public class AddWebApplicationFeatures : RoutedUICommand, IMenuCommand, IExternalTreeCommand, IExternalTreeCommandDefinition
    {
        /// <summary>
        /// Static because the base constructor call reads it for the title before any instance
        /// field exists. WebApplication scope is the widest of the four commands.
        /// </summary>
        private static readonly UIMenuContext MenuContext = new UIMenuContext(
            "ADD_WEBAPPLICATION_FEATURES",
            UIOptionType.Command,
            SpScope.WebApplication,
            "Add Web Application Components",
            "AddWebApplication");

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
        /// Initializes a new instance of the <see cref="AddWebApplicationFeatures"/> class.
        /// </summary>
        public AddWebApplicationFeatures() : base(
            BusinessProcessor.GetMenuResponse(MenuContext).GetTitle(),
            "AddWebApplicationFeatures",
            typeof(AddWebApplicationFeatures))
        {
            // The icon is loaded once per instance, at construction.
            Icon = TreeViewCommandHelper.GetIcon("Images/DMF_TreeView/CreateSubsite_16x16.png");

            // Runs at construction, so the protocol setting is in place before either handler
            // runs.
            TreeViewCommandHelper.SetSecurityProtocol();
        }

        /// <summary>
        /// Called when [command can execute].
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="args">The <see cref="CanExecuteRoutedEventArgs"/> instance containing the event data.</param>
        private void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            // When the arguments do not check out, CanExecute keeps its WPF default of false.
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeViewProxy))
            {
                return;
            }
            
            // CanExecute is set only inside both conditions. Web applications that are not
            // cloud-hosted keep the default of false, so the entry stays disabled for them.
            if (SharePointHelper.IsOffice365SharePoint(treeViewProxy.SelectedItem.WebAppUrl))
            {
                // Personal storage tenants are excluded as well. For them the entry stays disabled
                // even for users who hold the permissions.
                if (!SharePointHelper.IsOffice365OneDrive(treeViewProxy.SelectedItem.WebAppUrl))
                {
                    // This uses a separate checker method from the other three commands, keyed on
                    // the web application URL.
                    args.CanExecute = PermissionChecker.CanAddWebApplicationExecute(treeViewProxy.SelectedItem.WebAppUrl, treeViewProxy.SelectedItem.ID);
                }
            }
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

                // The result is ignored. Unlike the other three commands, no tree node is
                // refreshed after the dialog closes.
                featuresView.ShowDialog();
            }
            catch (Exception exception)
            {
                // Only the message is logged, and the user is not told that the command failed.
                Log.FullLog("AddWebApplicationFeatures.OnCommandExecuted error. " + exception.Message);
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
            // Offered only on web application nodes, which is what makes WebAppUrl the key used in
            // CanExecute.
            get { return TreeItemTypes.WebApplication; }
        }

        /// <summary>
        /// The permissions required for this command to be enabled. A combination of multiple permissions can be specified by using the or (|) operator.
        /// </summary>
        public BasePermissions RequiredPermissions
        {
            // An empty mask means the tree applies no permission filter, so access depends
            // entirely on the cloud and permission checks in CanExecute.
            get { return BasePermissions.EmptyMask; }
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
            get { return Enumerable.Empty<IExternalTreeCommandDefinition>(); }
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
