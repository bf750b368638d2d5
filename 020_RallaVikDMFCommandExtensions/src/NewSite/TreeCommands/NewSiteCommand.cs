/*
 * Tree-view command that adds a new-site entry to site collection nodes and opens the new-site
 * dialog. CanExecute checks the selected item's path and passes the web URL with a CommandUtility
 * check to CanExecuteWithCache. Executed resolves the item's site configuration, looks up the
 * numbering list, fills the dialog's view model and refreshes the node when the dialog returns
 * true. The extension attribute lists the configuration file that CommandUtility watches for
 * changes.
 */
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.NewSite.CreateSite;
using RallaVik.DMF.CommandExtensions.NewSite.Utilities;
using RallaVik.DMF.CommandExtensions.NewSite.View;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace RallaVik.DMF.CommandExtensions.NewSite.TreeCommands
{
	[DMFExtension(typeof(IExternalTreeCommandDefinition), Name = "New Site", RequiresLicence = true,
		ConfigurationFiles = new[] { FilePaths.NewSiteConfigPath }, Version = "1.0.5.0")]
	public class NewSiteCommand : DMFRoutedUICommand, IExternalTreeCommand
	{
		// Reads this class's own extension attribute so its configuration file list can be handed
		// to CommandUtility.
		private static readonly IDMFExtension s_extension = Attribute.GetCustomAttribute(typeof(NewSiteCommand), typeof(DMFExtensionAttribute)) as DMFExtensionAttribute;

		// Static, so all instances share one cache of CanExecute answers.
		private static readonly Interop.Cache.DMFCache s_canExecuteCache = new Interop.Cache.DMFCache();

		protected override Interop.Cache.DMFCache CanExecuteCache => s_canExecuteCache;

		public Image Icon { get; }

		public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;

		public TreeItemTypes SupportedItemTypes => TreeItemTypes.SiteCollection;

		public BasePermissions RequiredPermissions => BasePermissions.ManageLists;

		public bool ExplicitlyDisabled => false;

		public IExternalTreeCommand Command => this;

		public CanExecuteRoutedEventHandler CommandCanExecute => OnCommandCanExecute;

		public ExecutedRoutedEventHandler CommandExecuted => OnCommandExecuted;

		// Places the entry in the menu before the command named CreateLibrary.
		public string InsertBefore => "CreateLibrary";

		public string InsertAt => null;

		public InsertPosition InsertPosition => InsertPosition.Before;

		public System.Collections.Generic.IEnumerable<IExternalTreeCommandDefinition> Children => System.Linq.Enumerable.Empty<IExternalTreeCommandDefinition>();

		string IDMFCommand.Name => Name;

		string IDMFCommand.Text { get => Text; set => Text = value; }

		InputGestureCollection IDMFCommand.InputGestures => InputGestures;

		public string InsertParent => null;

		// Menu text is taken from the configured MenuLabel, which itself falls back to 'New Site'.
		public NewSiteCommand() : base(CommandUtility.MenuLabel ?? "", nameof(NewSiteCommand), typeof(NewSiteCommand))
		{
			Icon = CommonCommandUtility.GetDpiAwareIcon(@"NewSite/Images", "SharePoint.png", "SharePoint@2x.png", "SharePoint@3x.png", "SharePoint@4x.png");
		}

		// An exception is logged and leaves args.CanExecute unchanged.
		private void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
		{
			try
			{
				if (!CommandUtility.ValidateCanExecuteArgs(args, out var webUrl))
				{
					args.CanExecute = false;
					return;
				}

				// The delegate's check also sets CommandUtility.SiteConfiguration as a side
				// effect.
				args.CanExecute = CanExecuteWithCache(webUrl, () => CommandUtility.CanExecuteNewSiteCommand(webUrl, s_extension.ConfigurationFiles));
			}
			catch (Exception ex)
			{
				Logging.LogError(ex);
			}
		}

		// Declared async void as a routed event handler; exceptions in the try block, including
		// after the await, are logged and shown in a generic error box.
		private async void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
		{
			if (!(args.Source is IDMFTreeView tree))
			{
				Logging.LogError($"{nameof(args.Source)} was not of type {nameof(IDMFTreeView)}.");
				return;
			}

			if (!(tree.SelectedItem is IDMFTreeViewItem selectedItem))
			{
				Logging.LogInformation("No selected item.");
				return;
			}

			try
			{
				// Looked up for this item: a cached CanExecute answer leaves SiteConfiguration with
				// the item last computed.
				CommandUtility.TryGetNewSiteConfiguration(CommandUtility.NewSiteConfig, selectedItem.Path, out var config);
				// A null NewSiteConfig also leaves config null, so both cases end here with a
				// logged error and no dialog.
				if (CommandUtility.NewSiteConfig == null || config == null)
				{
					Logging.LogError("Unable to find site configuration.");
					return;
				}

				// Item1 tells whether the numbering list exists; Item2 and Item3 are its web URL
				// and title, passed on to the dialog.
				var numberingListResult = await CommonCommandUtility.TryGetNumberingList(selectedItem, config.ListUrl, config.ListDisplayName);
				var newSiteView = CreateNewSiteView(selectedItem, config, numberingListResult.Item1, numberingListResult.Item2, numberingListResult.Item3);
				if (newSiteView.ShowDialog() == true)
					tree.RefreshSelectedItem();
			}
			catch (Exception ex)
			{
				Logging.LogError(ex);
				System.Windows.Forms.MessageBox.Show(Application.Current.Resources["_DMF__GenericError"].ToString(), CommandUtility.MenuLabel, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
			}
		}

		// Fills the dialog's view model from the tree item and configuration, and may change
		// config.ExtendedProperties in place.
		private static NewSiteView CreateNewSiteView(IDMFTreeViewItem item, Configurations.SiteConfiguration config, bool listExists, string listWebUrl, string listName)
		{
			var newSiteView = new NewSiteView();
			WindowUtility.SetProcessMainWindowOwner(newSiteView);
			if (config.ExtendedProperties != null)
			{
				// Exactly one property is required. Otherwise the properties are removed from this
				// configuration object, which stays cached in NewSiteConfig until a reload, so
				// later dialogs skip them too.
				if (config.ExtendedProperties.Properties.Count != 1)
				{
					config.ExtendedProperties = null; //don't allow saving of the extended property,
					Logging.LogError("The extended properties section in NewSiteConfiguration.xml is invalid, a single user property must be specified.");
				}
				else
				{
					newSiteView.nsvm.UserExtendedProperty = config.ExtendedProperties.Properties.FirstOrDefault();
				}
			}
			newSiteView.nsvm.Config = config;
			newSiteView.nsvm.SiteCollectionUrl = item.Path.TrimEnd('/');
			newSiteView.nsvm.WebAppUrl = item.WebAppUrl.TrimEnd('/');
			newSiteView.nsvm.SiteNameLabel = config.SiteNameLabel;
			// SiteNumberLabel is read without a null test; a missing element throws here and the
			// caller shows the generic error.
			newSiteView.nsvm.SiteNumberLabel = config.SiteNumberLabel.Text;
			newSiteView.nsvm.ViewTitle = CommandUtility.MenuLabel;
			// Without a numbering list no number can be generated, so a hidden number field is
			// forced visible for the user to type one.
			if (!listExists && !config.SiteNumberLabel.Visible)
			{
				newSiteView.nsvm.SiteNumberVisible = true;
				Logging.LogInformation("Site Numbering lists is not available and SiteNumberLabel is hidden in NewSiteConfiguration.xml, showing Site Number to the user.");
			}
			else
			{
				newSiteView.nsvm.SiteNumberVisible = config.SiteNumberLabel.Visible;
			}
			newSiteView.nsvm.NumberingListWebUrl = listWebUrl;
			newSiteView.nsvm.NumberingListTitle = listName;
			return newSiteView;
		}
	}
}
