/*
 * Decides whether the new-library command may run, and gathers what it needs from the new-library
 * configuration file and from the target site. The configuration is deserialised lazily into a
 * static field shared by all callers. It is reloaded when HasConfiguration is asked to check for a
 * refresh and the cached files have changed. CanExecute gates the command on configuration, root
 * rules and site permission. GetLibraryConfiguration picks the entry for a site.
 * IsValidLibraryConfiguration checks extended properties and yields the list title and properties
 * that TryGetSiteProperties then reads from the site.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Utilities;
using Microsoft.SharePoint.Client;
using NewLibraryWebExtensions = RallaVik.DMF.CommandExtensions.NewLibrary.Web.CsomExtensions;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Utilities
{
    internal static class CreateCommandUtility
    {
        /// <summary>
        /// Shared by every call in the process and null until first loaded. If deserialisation
        /// yields nothing it stays null, so the property below attempts the load again on each
        /// access.
        /// </summary>
        private static NewLibraryConfiguration s_configuration;

        private static NewLibraryConfiguration Configuration => s_configuration ?? (s_configuration = ReloadConfiguration());

        internal static bool HasConfiguration(string[] cachedConfigurationFiles, bool checkForRefresh)
        {
            if (checkForRefresh && DMFConfigurationUtility.IsConfigUpdated(cachedConfigurationFiles))
            {
                s_configuration = ReloadConfiguration();
            }

            // Without a refresh check this reports only whether a load has already happened; it
            // does not trigger the lazy load through Configuration.
            return s_configuration != null;
        }

        private static NewLibraryConfiguration ReloadConfiguration()
        {
            return Serializer.DeserialiseFile<NewLibraryConfiguration>(FilePaths.NewLibraryConfigurationStorePath, false);
        }

        /// <summary>
        /// Each setting falls back to a default when no configuration is loaded, so root creation
        /// is treated as disabled and the site collection check as required.
        /// </summary>
        internal static string MenuLabel => Configuration?.MenuLabel ?? "New Library";

        internal static bool TestValidation => Configuration?.TestValidation ?? false;

        internal static bool LibraryCreationAtRootDisabled => Configuration?.LibraryCreationAtRootDisabled ?? true;

        internal static bool CheckForGenericSiteCollection => Configuration?.CheckForConfigurableSiteCollection ?? true;
        
        internal static LibraryConfiguration GetLibraryConfiguration(string siteCollectionUrl)
        {
            // ensure trailing forward slash for the url for comparison/match purposes, this is stripped before saving
            siteCollectionUrl = siteCollectionUrl.EndsWith(@"/") ? siteCollectionUrl : $"{siteCollectionUrl}/";

            // attempt to find a match for the site collection
            var configuration = Configuration.LibraryConfigurations.FirstOrDefault(lc =>
                !string.IsNullOrWhiteSpace(lc.SiteCollectionUrl) && siteCollectionUrl.StartsWith(lc.SiteCollectionUrl, StringComparison.OrdinalIgnoreCase));
            // Entries are tried in file order and the first prefix match wins. A request for
            // /sites/a becomes /sites/a/, which an entry for /sites/ matches as well as one for
            // /sites/a/, so a broader entry listed first shadows a narrower one.
            if (configuration == null)
            {
                // if no match try to find the blank site collection entry
                configuration = Configuration.LibraryConfigurations.FirstOrDefault(lc =>
                    string.IsNullOrWhiteSpace(lc.SiteCollectionUrl));
            }
            return configuration;
        }

        internal static bool CanExecute(string webUrl, bool isSiteCollection, string[] cachedConfigurationFiles)
        {
            try
            {
                // && binds tighter than ||, so this refuses when configuration is absent, or when
                // the web is the site collection root and root creation is disabled.
                if (!HasConfiguration(cachedConfigurationFiles, true) ||
                    isSiteCollection && LibraryCreationAtRootDisabled)
                {
                    return false;
                }

                return UserHasPermissionToGenericSiteCollection(webUrl, CheckForGenericSiteCollection);
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                // Any failure, including an error while reloading configuration, is logged and
                // treated as not executable rather than propagating to the caller.
                return false;
            }
        }

        internal static bool UserHasPermissionToGenericSiteCollection(string webUrl, bool checkForGenericSiteCollection)
        {
            try
            {
                // The asynchronous authentication call is run synchronously, and the context is
                // disposed once the checks finish.
                using (var clientContext = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(webUrl)))
                {
                    // Both conditions must hold: the user needs the ManageLists effective
                    // permission, and the generic site collection test runs only when it is
                    // requested.
                    return clientContext.HasEffectivePermission(PermissionKind.ManageLists) && 
                           (!checkForGenericSiteCollection || NewLibraryWebExtensions.IsGenericSiteCollection(clientContext));
                }
            }
            catch (Exception)
            {
                // Errors here are swallowed without logging and read as no permission.
                return false;
            }
        }

        internal static bool TryGetSiteProperties(string webUrl, string sitePropertiesListTitle, List<ExtendedProperty> extendedProperties, out SitePropertyValues sitePropertyValues)
        {
            try
            {
                using (var clientContext = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(webUrl)))
                {
                    // A missing site-properties list gives a plain false with a null result rather
                    // than an error.
                    if (!NewLibraryWebExtensions.TryGetList(clientContext, sitePropertiesListTitle, out List list))
                    {
                        sitePropertyValues = null;
                        return false;
                    }

                    return NewLibraryWebExtensions.TryGetSitePropertiesFromList(clientContext, list, extendedProperties, out sitePropertyValues);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                sitePropertyValues = null;
                return false;
            }
        }

        internal static bool IsValidLibraryConfiguration(LibraryConfiguration libraryConfiguration, out string sitePropertiesListTitle, out List<ExtendedProperty> extendedProperties)
        {
            // Errors are accumulated, so a single log entry reports every problem across all
            // library types before the method fails.
            var sbError = new StringBuilder();
            var sitePropertiesListTitles = new List<string>();
            extendedProperties = new List<ExtendedProperty>();

            foreach (var libraryType in libraryConfiguration.LibraryTypes)
            {
                if (libraryType.ExtendedProperties != null)
                {
                    // A library type with extended properties must define exactly one property,
                    // and only then is that property added, so the output holds at most one
                    // property per type.
                    if (libraryType.ExtendedProperties.Properties.Count != 1)
                    {
                        sbError.AppendLine($"The extended properties section for library type '{libraryType.Name}' must contain a single user property.");
                    }
                    else
                    {
                        extendedProperties.Add(libraryType.ExtendedProperties.Properties[0]);
                    }

                    if (string.IsNullOrWhiteSpace(libraryType.ExtendedProperties.ListDisplayName))
                    {
                        sbError.AppendLine($"The extended properties section for library type '{libraryType.Name}' is missing the list display name.");
                    }
                    else
                    {
                        // Titles are lowercased before deduplication, so 'Site Props' and 'site
                        // props' count as one list, while 'A' and 'B' give two titles and fail the
                        // check below.
                        var displayNameLower = libraryType.ExtendedProperties.ListDisplayName.ToLower();
                        if (!sitePropertiesListTitles.Contains(displayNameLower))
                        {
                            sitePropertiesListTitles.Add(displayNameLower);
                        }
                    }
                }
            }

            if (sitePropertiesListTitles.Count > 1)
            {
                sbError.AppendLine($"Extended properties are not aligned, different list display names detected '{string.Join(", ", sitePropertiesListTitles)}'.");
            }

            if (sbError.Length > 0)
            {
                Logging.LogError($"The configuration in the '{FilePaths.NewLibraryConfigurationConfigPath}' file is invalid. {sbError}");
                sitePropertiesListTitle = null;
                extendedProperties = null;
                return false;
            }

            // The title returned is the lowercased form. It is null when no library type has
            // extended properties, and the property list is then empty.
            sitePropertiesListTitle = sitePropertiesListTitles.FirstOrDefault();
            return true;
        }
    }
}
