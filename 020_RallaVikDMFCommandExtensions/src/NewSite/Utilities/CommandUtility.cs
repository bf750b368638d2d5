/*
 * Loads the new-site XML settings on demand, decides whether the command applies to a web and
 * picks the site configuration whose collection URL starts that web's URL. The settings object
 * lives in a static field and is replaced when the configuration files change, which is checked
 * during CanExecute. CanExecute also needs ManageWeb permission on the web.
 */
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.NewSite.Configurations;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Utilities;
using System;
using System.Windows;

namespace RallaVik.DMF.CommandExtensions.NewSite.Utilities
{
	/// <summary>
	/// Holds the loaded new-site settings and the per-site configuration chosen by the last
	/// CanExecute check; the Executed handler looks up its item's configuration itself.
	/// </summary>
	internal static class CommandUtility
	{
		/// <summary>
		/// Loaded on first access; if loading yields null, every later access tries again.
		/// </summary>
		internal static Configurations.NewSiteConfiguration NewSiteConfig => s_newSiteConfig ?? (s_newSiteConfig = ReloadConfiguration());

		/// <summary>
		/// Falls back to 'New Site' when there are no settings or no label.
		/// </summary>
		internal static string MenuLabel => NewSiteConfig?.MenuLabel ?? "New Site";

		internal static bool TestValidation => NewSiteConfig?.TestValidation ?? false;

		private static Configurations.NewSiteConfiguration ReloadConfiguration()
		{
			return Serializer.LoadFromXml<Configurations.NewSiteConfiguration>();
		}

		/// <summary>
		/// The matched configuration from the last CanExecuteNewSiteCommand, or null when
		/// permission or matching failed.
		/// </summary>
		internal static SiteConfiguration SiteConfiguration { get; private set; }

		/// <summary>
		/// Accepts only a tree source with a selected item whose Path is not blank; that Path
		/// becomes the web URL.
		/// </summary>
		internal static bool ValidateCanExecuteArgs(RoutedEventArgs args, out string webUrl)
		{
			webUrl = null;
			if (!(args.Source is IDMFTreeView tree))
			{
				Logging.LogWarning("Unknown Source. CanExecute=False");
				return false;
			}

			var selectedItem = tree.SelectedItem;
			if (selectedItem == null)
			{
				Logging.LogInformation("No Selected Item. CanExecute=False");
				return false;
			}

			if (string.IsNullOrWhiteSpace(selectedItem.Path))
			{
				Logging.LogInformation("Item has no valid Path. CanExecute=False");
				return false;
			}

			webUrl = selectedItem.Path;
			return true;
		}

		/// <summary>
		/// Permission is checked first, so a user without ManageWeb never causes a reload here.
		/// </summary>
		internal static bool CanExecuteNewSiteCommand(string webUrl, string[] configurationFiles)
		{
			if (!UserHasPermission(webUrl))
			{
				SiteConfiguration = null;
				return false;
			}

			if (DMFConfigurationUtility.IsConfigUpdated(configurationFiles))
				s_newSiteConfig = ReloadConfiguration();

			if (!TryGetNewSiteConfiguration(NewSiteConfig, webUrl, out var configuration))
			{
				SiteConfiguration = null;
				return false;
			}

			SiteConfiguration = configuration;
			return true;
		}

		/// <summary>
		/// Any failure to connect or query counts as no permission.
		/// </summary>
		private static bool UserHasPermission(string webUrl)
		{
			try
			{
				using (var context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(webUrl)))
				{
					return CommonCsomExtensions.HasEffectivePermission(context, Microsoft.SharePoint.Client.PermissionKind.ManageWeb);
				}
			}
			catch (Exception)
			{
				return false;
			}
		}

		/// <summary>
		/// Scans entries in order: the first with a blank SiteCollectionUrl is kept as fallback,
		/// and the first other entry whose URL prefixes webUrl, ignoring case, wins at once.
		/// Example: with entries [blank, A], a URL starting with A returns A, any other returns the
		/// blank one; with no blank entry it returns false. A second entry with an empty URL
		/// reaches StartsWith and matches every URL.
		/// </summary>
		internal static bool TryGetNewSiteConfiguration<T>(Configurations.Interface.IConfiguration<T> newSiteConfig, string webUrl, out T siteConfiguration) where T : Configurations.Interface.IListConfiguration
		{
			siteConfiguration = default;
			if (newSiteConfig == null)
			{
				Logging.LogInformation("New Site Configuration is null. Xml configuration might be invalid. CanExecuteOnSite=False");
				return false;
			}

			if (string.IsNullOrWhiteSpace(webUrl))
			{
				Logging.LogInformation("WebUrl is empty. CanExecuteOnSite=False");
				return false;
			}

			T defaultGlobalConfiguration = default;
			bool hasDefaultGlobalConfiguration = false;
			foreach (var siteConfig in newSiteConfig.SiteConfiguration)
			{
				if (siteConfig == null)
					continue;

				if (string.IsNullOrWhiteSpace(siteConfig.SiteCollectionUrl) && !hasDefaultGlobalConfiguration)
				{
					defaultGlobalConfiguration = siteConfig;
					hasDefaultGlobalConfiguration = true;
				}
				else if (webUrl.StartsWith(siteConfig.SiteCollectionUrl, StringComparison.OrdinalIgnoreCase))
				{
					siteConfiguration = siteConfig;
					return true;
				}
			}

			siteConfiguration = defaultGlobalConfiguration;
			return hasDefaultGlobalConfiguration;
		}

		private static bool TryGetParentWeb(IDMFTreeViewItem item, out IDMFTreeViewItem webItem)
		{
			return TryGetParentOrSelfByType(
				item,
				TreeItemTypes.SiteCollection | TreeItemTypes.Site,
				TreeItemTypes.WebApplication | TreeItemTypes.Servers,
				out webItem);
		}

		private static bool TryGetParentOrSelfByType(IDMFTreeViewItem item, TreeItemTypes types, TreeItemTypes parentTypesToBreak, out IDMFTreeViewItem parentItem)
		{
			try
			{
				if (item == null)
				{
					parentItem = null;
					return false;
				}

				if ((item.BaseItemType & types) == item.BaseItemType)
				{
					parentItem = item;
					return true;
				}

				if ((item.BaseItemType & parentTypesToBreak) == item.BaseItemType)
				{
					parentItem = null;
					return false;
				}

				return TryGetParentOrSelfByType(item.Parent, types, parentTypesToBreak, out parentItem);
			}
			catch (Exception ex)
			{
				Logging.LogError(string.Format("{0} - {1}", nameof(TryGetParentOrSelfByType), ex));
				parentItem = null;
				return false;
			}
		}

		/// <summary>
		/// Backing field for NewSiteConfig; CanExecuteNewSiteCommand also replaces it when the
		/// files change.
		/// </summary>
		private static Configurations.NewSiteConfiguration s_newSiteConfig;
	}
}
