/*
 * Adds a "New Subscription" command to the host's tree. The command is enabled only while
 * subscription servers exist. Running it stores the selected tree item in a static property and
 * opens ItemPropertiesWindow as a modal dialog centred on the tree's window. The class is both the
 * command and its own definition, which places it before "AddToFavorites" and limits it to
 * SharePoint and favourites modes and to site through document set items.
 */
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;

namespace RallaVik.DMF.PushFavorites.Management
{
    [DMFExtension(typeof(IExternalTreeCommandDefinition), typeof(NewSubscriptionCommand), Author = "RallaVik", Name = "New Subscription Command", MinSupportedVersion = "8.7.65.0", RequiresLicence = true)]
    public class NewSubscriptionCommand : RoutedUICommand, IExternalTreeCommand, IExternalTreeCommandDefinition
    {
        /// <summary>
        /// Static, so the value is shared by every instance. Each execution overwrites it, with
        /// null when the source is not an IDMFTreeView.
        /// </summary>
        public static IDMFTreeViewItem SelectedTreeViewItem { get; set; }

        public Image Icon { get; }

        public NewSubscriptionCommand() : base("New Subscription", "NewSubscriptionCommand", typeof(NewSubscriptionCommand))
        {
            // The icon is loaded from a pack URI that points into this assembly's Resources
            // folder.
            var bitmapImage = new BitmapImage();
            bitmapImage.BeginInit();
            bitmapImage.UriSource = new System.Uri("pack://application:,,,/RallaVik.DMF.PushFavorites;component/Resources/ListSynchronize_32x32.png", System.UriKind.Absolute);
            bitmapImage.EndInit();

            Icon = new Image()
            {
                Source = bitmapImage
            };
        }

        private void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            // WPF re-queries CanExecute often; while no subscription server is returned, the
            // command stays disabled.
            var servers = SubscriptionServersView.GetSubscriptionServers();
            args.CanExecute = servers.Any();
        }

        private void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                var treeView = args.Source as IDMFTreeView;
                SelectedTreeViewItem = treeView?.SelectedItem;

                // The item name is appended to the title; with nothing selected, only the "New
                // Subscription - " prefix remains.
                var window = new ItemPropertiesWindow()
                {
                    Title = "New Subscription - " + SelectedTreeViewItem?.Name
                };

                // Owner is set only when the tree sits in a window, so the dialog can centre on
                // it; otherwise the default startup placement applies.
                if (treeView?.TreeView is FrameworkElement element)
                {
                    var parentWindow = Window.GetWindow(element);
                    if (parentWindow != null)
                    {
                        window.Owner = parentWindow;
                        window.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                    }
                }

                // ShowDialog blocks until the dialog closes. Any exception while building or
                // showing the dialog is traced rather than thrown into the host.
                window.ShowDialog();
            }
            catch (System.Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        #region IDMFTreeCommand Members

        public TreeModes AvailableInModes
        {
            get { return TreeModes.SharePoint | TreeModes.Favourites; }
        }

        public TreeItemTypes SupportedItemTypes
        {
            get { return TreeItemTypes.SiteCollection | TreeItemTypes.Site | TreeItemTypes.Library | TreeItemTypes.Folder | TreeItemTypes.DocumentSet; }
        }

        #endregion

        #region IDMFCommand Members

        public BasePermissions RequiredPermissions
        {
            get { return BasePermissions.Open; }
        }

        public bool ExplicitlyDisabled
        {
            get { return false; }
        }

        /// <summary>
        /// These explicit IDMFCommand members pass through the RoutedUICommand's own Name, Text and
        /// InputGestures.
        /// </summary>
        string IDMFCommand.Name
        {
            get { return Name; }
        }

        string IDMFCommand.Text
        {
            get { return Text; }

            set { Text = value; }
        }

        InputGestureCollection IDMFCommand.InputGestures
        {
            get { return InputGestures; }
        } 

        #endregion

        #region IExternalTreeCommandDefinition Members

        public IExternalTreeCommand Command
        {
            // The definition returns itself as the command, so the handlers below run against this
            // same instance.
            get { return this;  }
        }

        public CanExecuteRoutedEventHandler CommandCanExecute
        {
            get { return OnCommandCanExecute; }
        }

        public ExecutedRoutedEventHandler CommandExecuted
        {
            get { return OnCommandExecuted; }
        }

        public string InsertBefore
        {
            get { return null; }
        }

        /// <summary>
        /// The command is placed before the one named "AddToFavorites"; InsertBefore and
        /// InsertParent stay null.
        /// </summary>
        public string InsertAt
        {
            get { return "AddToFavorites"; }
        }

        public InsertPosition InsertPosition
        {
            get { return InsertPosition.Before;  }
        }

        public System.Collections.Generic.IEnumerable<IExternalTreeCommandDefinition> Children
        {
            get { return null; }
        }

        public string InsertParent
        {
            get { return null; }
        }
        #endregion
    }
}
