namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    using System;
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
    /// Represents the structure of the AddLibraryFeatures entity.
    /// </summary>
    /// <seealso cref="System.Windows.Input.RoutedUICommand" />
    /// <seealso cref="IMenuCommand" />
    /// <seealso cref="IDMFTreeCommand" />
    /// <seealso cref="ICommand" />
    /// <seealso cref="IExternalTreeCommandDefinition" />
    public class AddLibraryFeatures : RoutedUICommand, IMenuCommand, IExternalTreeCommand, IExternalTreeCommandDefinition
    {
        /// <summary>
        /// Static because the base constructor call reads it for the title, and that runs before
        /// any instance field exists. Library scope ties this command to the library-level
        /// components dialog.
        /// </summary>
        private static readonly UIMenuContext MenuContext = new UIMenuContext(
            "ADD_LIBRARY_FEATURES",
            UIOptionType.Command,
            SpScope.Library,
            "Add Library Components",
            "AddLibrary");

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
        /// Initializes a new instance of the <see cref="AddLibraryFeatures"/> class.
        /// </summary>
        public AddLibraryFeatures() : base(
            BusinessProcessor.GetMenuResponse(MenuContext).GetTitle(),
            "AddLibraryFeatures",
            typeof(AddLibraryFeatures))
        {
            // The icon is loaded once per instance, when the command is built, not each time the
            // menu opens.
            Icon = TreeViewCommandHelper.GetIcon("Images/DMF_TreeView/ListCreateDocumentLibrary_16x16.png");

            // Runs at construction, so the protocol setting is in place before either handler can
            // reach SharePoint.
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
            
            // Unlike the site and site collection commands, this passes the item's web URL rather
            // than its Path, because a library sits inside a web.
            args.CanExecute = PermissionChecker.CanExecute(
                treeViewProxy.SelectedItem.WebUrl, 
                treeViewProxy.SelectedItem.ID);
        }

        /// <summary>
        /// Called when [command executed].
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="args">The <see cref="ExecutedRoutedEventArgs"/> instance containing the event data.</param>
        private void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            // Every failure, including building the dialog, is caught here so that a command error
            // never reaches the tree's event routing.
            try
            {
                // The check runs again because Executed can be raised without a fresh CanExecute
                // pass.
                if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out var treeViewProxy))
                {
                    return;
                }

                var featuresView = new FeaturesView(MenuContext, treeViewProxy.SelectedItem);

                // ShowDialog blocks until the dialog closes, so the owner has to be set before it.
                WindowUtility.SetProcessMainWindowOwner(featuresView);

                var dialogResult = featuresView.ShowDialog();

                // ShowDialog returns a nullable bool. Null or false means the user cancelled, and
                // the tree is then left as it is.
                if (dialogResult.HasValue && dialogResult.Value)
                {
                    // Only the selected library node is reloaded, so that newly added components
                    // appear without rebuilding the whole tree.
                    treeViewProxy.RefreshSelectedItem();
                }
            }
            catch (Exception exception)
            {
                // Only the message is logged, not the stack trace, and the user gets no prompt
                // when the command fails.
                Log.FullLog("AddLibraryFeatures.OnCommandExecuted error. " + exception.Message);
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
            // Restricting the item type to libraries is what makes the WebUrl lookup in CanExecute
            // valid.
            get { return TreeItemTypes.Library; }
        }

        /// <summary>
        /// The permissions required for this command to be enabled. A combination of multiple permissions can be specified by using the or (|) operator.
        /// </summary>
        public BasePermissions RequiredPermissions
        {
            // Manage Lists is the SharePoint permission the tree checks before it shows this
            // entry, and CanExecute is a further check.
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
            // Before is returned even though InsertBefore is null, so this value has no effect
            // unless an anchor is set.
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
