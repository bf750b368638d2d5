/*
 * Creates a SharePoint subsite under a site collection and can record a properties item in it.
 * Execute runs the steps in a fixed order: resolve name and number, run post-validation commands,
 * refuse if a site or library already uses the leaf URL, reserve a number in the numbering list
 * when the user gave none, create the web, delete its document library, then save extended
 * properties. Each step reports progress, and the first failure returns false with a message;
 * earlier steps are not undone. Each SharePoint step opens its own authenticated client context.
 */
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.Web;
using RallaVik.DMF.CommandExtensions.NewSite.Configurations;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Utilities;
using Microsoft.SharePoint.Client;
using System;
using System.Linq;
using WebCreationInformation = Microsoft.SharePoint.Client.WebCreationInformation;

namespace RallaVik.DMF.CommandExtensions.NewSite.CreateSite
{
	internal partial class CreateNewSite : CreateNewBase
	{
		/// <summary>
		/// Copies validation and extended-property settings from the site configuration and fills
		/// in default column names and leaf prefix. The trailing slash is trimmed so URLs later
		/// joined with '/' get no double slash.
		/// </summary>
		internal CreateNewSite(string siteCollectionUrl, SiteConfiguration siteConfiguration, string numberingListWebUrl, string numberingListTitle) : base(numberingListWebUrl, numberingListTitle)
		{
			_siteCollectionUrl = siteCollectionUrl.TrimEnd('/');
			ValidationDisabled = siteConfiguration.ValidationDisabled;
			ValidationModels = siteConfiguration.ValidationModels;
			ExtendedProperties = siteConfiguration.ExtendedProperties;
			// Only null falls back to a default; an empty string from the configuration is kept as
			// given.
			LeafUrlPrefix = siteConfiguration.SiteLeafUrlPrefix ?? "S";
			ItemNoFieldName = siteConfiguration.ListNoColumn ?? "mvItemNo";
			PrefixFieldName = siteConfiguration.ListPrefix ?? "mvNumberPrefix";
			SuffixFieldName = siteConfiguration.ListSuffix ?? "mvNumberSuffix";
			NumPositionFieldName = siteConfiguration.ListNumPosition ?? "mvNumberPosition";
		}

		/// <summary>
		/// Returns (true, empty) on success or (false, message) at the first failing step. Progress
		/// goes 10, 20, 30, 40, then 50 and 60 only when extended properties are saved, then 100.
		/// </summary>
		internal (bool, string) Execute(string siteName, string siteNumber, string selectedUser, IProgress<(string progressMessage, int progress)> progress)
		{
			progress.Report(("Determining Site Name and Number", 10));
			if (!TryDetermineNameAndNumber(siteName, siteNumber, out var numberProvidedByUser, out var numberToUse, out var leafUrlToUse))
				return (false, "Failed to determine the new site's name and number.");

			if (!TryRunPostValidationCommands(numberToUse, leafUrlToUse, numberProvidedByUser, out var postValidationResult))
				return (false, "Failed to run post validation commands.");

			progress.Report(("Checking Site", 20));
			// The leaf URL tested is the one returned by post-validation, not the one determined
			// before it; a match on either a subsite or a library blocks creation.
			if (CheckExists(postValidationResult))
				return (false, $"A site or library already exists with the same '{postValidationResult.LeafUrl}' leaf URL.");

			// A number typed by the user is never written to the numbering list; an automatically
			// chosen number is reserved here, before the site exists.
			if (!postValidationResult.NumberProvidedByUser && !TryUpdateNumberingList(postValidationResult))
				return (false, "Failed to update site numbering list.");

			progress.Report(("Creating Site", 30));
			if (!TryCreateSite(postValidationResult, out var siteUrl))
				return (false, "Failed to create or configure the site.");

			progress.Report(("Deleting Document Library from Created Site", 40));
			// This step returns nothing to test, so Execute moves straight on to extended
			// properties.
			DeleteDocumentLibrary(siteUrl);

			if (ExtendedProperties != null && !TrySaveExtendedProperties(postValidationResult, siteUrl, selectedUser, progress))
				return (false, "Failed to save extended properties.");

			progress.Report(("Finished", 100));
			return (true, string.Empty);
		}

		private bool CheckExists(PostValidationResult result)
		{
			return RestRequests.CheckSiteUrlExists(_siteCollectionUrl, result.LeafUrl)
				|| RestRequests.CheckLibraryUrlExist(_siteCollectionUrl, result.LeafUrl);
		}

		/// <summary>
		/// Loads the parent web's URL, template, language, permissions and configuration in one
		/// round trip, picks the template and inheritance from them, adds the subweb, then sets
		/// navigation and permissions. Any exception is logged and gives false with a null URL.
		/// </summary>
		private bool TryCreateSite(PostValidationResult result, out string createdSiteUrl)
		{
			try
			{
				using (var context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(_siteCollectionUrl)))
				{
					var web = context.Web;
					context.Load(web, pw => pw.Url, pw => pw.WebTemplate, pw => pw.Language,
						pw => pw.EffectiveBasePermissions, pw => pw.Configuration);
					context.ExecuteQuery();
					// Under a group-connected or communication-site parent the new web does not
					// use the parent's permissions; under any other template it does.
					bool useParentPermissions = true;
					if (web.WebTemplate.Equals("GROUP", StringComparison.OrdinalIgnoreCase)
						|| web.WebTemplate.Equals("SITEPAGEPUBLISHING", StringComparison.OrdinalIgnoreCase)) //Group (Teams) or Communication Site template
					{
						useParentPermissions = false;
					}

					string webTemplate;
					// Example: WebTemplate 'STS' with Configuration 0 gives 'STS#0', which is
					// reused as is; 'GROUP#0' or any other combination falls back to 'STS#3'.
					var baseTemplateConfiguration = $"{web.WebTemplate}#{web.Configuration}";
					if (baseTemplateConfiguration.Equals("STS#0", StringComparison.OrdinalIgnoreCase)) //Team site template
					{
						webTemplate = baseTemplateConfiguration;
					}
					else
					{
						webTemplate = "STS#3";
					}

					#region Create Web
					var webCreationInfo = new WebCreationInformation
					{
						Url = result.LeafUrl,
						Title = result.Name,
						Description = result.Name,
						UseSamePermissionsAsParentSite = useParentPermissions,
						WebTemplate = webTemplate,
						Language = (int)web.Language
					};

					var newWeb = web.Webs.Add(webCreationInfo);
					// The web has to exist on the server before its navigation or role inheritance
					// can be changed.
					context.ExecuteQuery();
					#endregion

					#region Navigation Settings
					// The parent web is passed so its already loaded EffectiveBasePermissions can
					// be checked without another query.
					UpdateSiteNavigation(newWeb, result, web);
					#endregion

					#region Permissions
					if (!useParentPermissions)
					{
						newWeb.ResetRoleInheritance();
						context.ExecuteQuery();
					}
					#endregion

					// The new web is a direct child of the collection's root web, so its URL is
					// the collection URL plus the leaf.
					createdSiteUrl = _siteCollectionUrl.TrimEnd('/') + "/" + result.LeafUrl;
					return true;
				}
			}
			catch (Exception ex)
			{
				Logging.LogError(ex);
				createdSiteUrl = null;
				return false;
			}
		}

		/// <summary>
		/// Turns on shared top navigation only when the collection URL supports special characters
		/// in paths and the caller can add and customize pages on the parent. Failures are logged
		/// and swallowed, so site creation still counts as successful.
		/// </summary>
		private void UpdateSiteNavigation(Web web, PostValidationResult result, Web parentWeb)
		{
			try
			{
				if (DMFUrlUtility.SupportsSpecialCharactersInPath(_siteCollectionUrl) && parentWeb.EffectiveBasePermissions.Has(PermissionKind.AddAndCustomizePages))
				{
					web.Navigation.UseShared = true;
					web.Update();
					web.Context.ExecuteQuery();
				}
			}
			catch (Exception ex)
			{
				Logging.LogError($"Failed to update navigation to shared for the newly created site '{result.Name}'. {ex}");
			}
		}

		/// <summary>
		/// Checks the extended-property settings, copies the list definition into the new site,
		/// then adds one item. A missing property or list name fails the whole Execute even though
		/// the site already exists.
		/// </summary>
		private bool TrySaveExtendedProperties(PostValidationResult postValidationResult, string createdSiteUrl, string siteUser, IProgress<(string progressMessage, int progress)> progress)
		{
			if (ExtendedProperties.Properties.Any() == false)
			{
				Logging.LogError("The new site extension - the extended properties have no properties defined.");
				return false;
			}

			if (string.IsNullOrWhiteSpace(ExtendedProperties.ListDisplayName))
			{
				Logging.LogError("The new site extension - the extended properties are missing a list display name.");
				return false;
			}

			if (!TryGetListInstance(ExtendedProperties.ListDisplayName, out var listInstance))
				return false;

			progress.Report(("Creating Site Properties List", 50));
			if (!TryCreateSitePropertiesList(createdSiteUrl, ExtendedProperties.ListDisplayName, listInstance))
				return false;

			progress.Report(("Saving extended properties", 60));
			return TrySaveExtendedPropertiesToList(postValidationResult, createdSiteUrl, siteUser);
		}

		/// <summary>
		/// Builds the list in the new site from the list instance, applies its properties and
		/// content types, then copies views from the list of the same title in the root web of the
		/// collection. Failed content types or any exception give false.
		/// </summary>
		private static bool TryCreateSitePropertiesList(string createdSiteUrl, string sourceListTitle, ListInstance listInstance)
		{
			try
			{
				using (var context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(createdSiteUrl)))
				{
					var createdList = context.CreateList(listInstance);
					context.UpdateListProperties(createdList, listInstance);
					if (context.TryCreateListContentTypes(createdList, listInstance) == false)
						return false;

					var rootSite = context.Site.RootWeb;
					context.Load(rootSite);
					context.ExecuteQuery();
					var sourceList = rootSite.Lists.GetByTitle(sourceListTitle);
					context.CopyListViews(sourceList, createdList);
				}
				return true;
			}
			catch (Exception ex)
			{
				Logging.LogError(ex);
				return false;
			}
		}

		/// <summary>
		/// The first configured property names the user column. The item gets the site name as
		/// Title and, when a user name is given, that user; with a blank user the item is still
		/// created with only Title.
		/// </summary>
		private bool TrySaveExtendedPropertiesToList(PostValidationResult postValidationResult, string createdSiteUrl, string siteUser)
		{
			var userProperty = ExtendedProperties.Properties.FirstOrDefault();
			if (userProperty == null)
			{
				Logging.LogError("The new site extension - user property not specified in the extended properties.");
				return false;
			}

			try
			{
				using (var context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(createdSiteUrl)))
				{
					if (context.TryGetList(ExtendedProperties.ListDisplayName, out var list) == false)
						return false;

					var creationInformation = new ListItemCreationInformation();
					var item = list.AddItem(creationInformation);
					item["Title"] = postValidationResult.Name;
					if (string.IsNullOrWhiteSpace(siteUser) == false)
						item[userProperty.DestinationColumn] = context.Web.EnsureUser(siteUser);

					item.Update();
					context.ExecuteQuery();
				}
				return true;
			}
			catch (Exception ex)
			{
				Logging.LogError($"Failed to create item in list '{ExtendedProperties.ListDisplayName}' with the field '{userProperty.DestinationColumn}' set to '{siteUser}'. {ex}");
				return false;
			}
		}

		/// <summary>
		/// Collection URL without trailing slash, set once by the constructor.
		/// </summary>
		private readonly string _siteCollectionUrl;
	}
}
