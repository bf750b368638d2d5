/*
 * Supplies the update-library command with its settings, its enablement check and the view titles
 * of an existing library. Like the create command, it lazily deserialises its own configuration
 * file into a static field and reloads it when a refresh check finds the cached files changed. Its
 * permission check reuses the create command's and always requires the generic site collection
 * test. It has no root-site restriction.
 */
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.Web;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Utilities;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Utilities
{
    internal static class UpdateCommandUtility
    {
        /// <summary>
        /// Null until loaded. A null result from deserialisation leaves it null, so the property
        /// below attempts the load again on the next access.
        /// </summary>
        private static UpdateLibraryCommandConfiguration s_configuration;

        private static UpdateLibraryCommandConfiguration Configuration => s_configuration ?? (s_configuration = ReloadUpdateLibraryCommandConfiguration());

        internal static bool HasConfiguration(string[] cachedConfigurationFiles, bool checkForRefresh)
        {
            if (checkForRefresh && DMFConfigurationUtility.IsConfigUpdated(cachedConfigurationFiles))
            {
                s_configuration = ReloadUpdateLibraryCommandConfiguration();
            }

            return s_configuration != null;
        }
        
        private static UpdateLibraryCommandConfiguration ReloadUpdateLibraryCommandConfiguration()
        {
            return Serializer.DeserialiseFile<UpdateLibraryCommandConfiguration>(FilePaths.UpdateLibraryConfigurationStorePath, false);
        }

        /// <summary>
        /// Without a loaded configuration the label falls back to a fixed default and the command
        /// counts as disabled.
        /// </summary>
        internal static string MenuLabel => Configuration?.MenuLabel ?? "Update Library";

        internal static bool CommandEnabled => Configuration?.CommandEnabled ?? false;

        internal static UpdateLibraryConfiguration GetLibraryConfiguration(string siteCollectionUrl)
        {
            // ensure trailing forward slash for the url for comparison/match purposes, this is stripped before saving
            siteCollectionUrl = siteCollectionUrl.EndsWith(@"/") ? siteCollectionUrl : $"{siteCollectionUrl}/";

            // attempt to find a match for the site collection
            var configuration = Configuration.UpdateLibraryConfigurations.FirstOrDefault(lc =>
                !string.IsNullOrWhiteSpace(lc.SiteCollectionUrl) && siteCollectionUrl.StartsWith(lc.SiteCollectionUrl, StringComparison.OrdinalIgnoreCase));
            // The same ordering rule as the create command applies: the first prefix match in file
            // order wins, and the entry with a blank URL then acts as a catch-all.
            if (configuration == null)
            {
                // if no match try to find the blank site collection entry
                configuration = Configuration.UpdateLibraryConfigurations.FirstOrDefault(lc =>
                    string.IsNullOrWhiteSpace(lc.SiteCollectionUrl));
            }
            return configuration;
        }

        internal static bool CanExecute(string webUrl, string[] cachedConfigurationFiles)
        {
            try
            {
                // Short-circuits, so the site is contacted only when a configuration is present.
                return HasConfiguration(cachedConfigurationFiles, true) && CreateCommandUtility.UserHasPermissionToGenericSiteCollection(webUrl, true);
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return false;
            }
        }

        internal static bool TryGetLibraryViews(string webUrl, string libraryName, out List<string> libraryViews)
        {
            try
            {
                using (var clientContext = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(webUrl)))
                {
                    // A missing library and a null view collection both give false with a null
                    // list. Only success yields the titles, and that list may be empty.
                    if (!clientContext.TryGetList(libraryName, out List list))
                    {
                        libraryViews = null;
                        return false;
                    }
                    var views = list.GetLibraryViews();
                    if (views != null)
                    {
                        libraryViews = views.Select(v => v.Title).ToList();
                        return true;
                    }
                    libraryViews = null;
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Connection or query failures are logged and reported the same way as a missing
                // library.
                Logging.LogError(ex);
                libraryViews = null;
                return false;
            }
        }
    }
}
