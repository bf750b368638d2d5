/*
 * Creates and then provisions a new site collection through a provisioning client, reporting a
 * message and a percentage as it goes. Execute runs its steps in a fixed order: create the client,
 * resolve the name and number, post-validate, build the URL, reject an existing URL, update the
 * numbering list, create the site, then configure it. It stops at the first failure and returns a
 * message. The constructor copies configuration into base-class state used by the name, validation
 * and numbering steps. It also keeps the SiteCollection object, which the steps fill in before it
 * is sent to the client.
 */
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.NewSiteCollection.Configurations;
using RallaVik.DMF.CommandExtensions.NewSiteCollection.Utilities;
using RallaVik.DMF.Interop;
using RallaVik.Solutions.Provisioning.Interfaces;
using System;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.CreateSiteCollection
{
    internal class CreateNewSiteCollection : CreateNewBase
    {
        /// <summary>
        /// webAppUrl and siteCollectionConfiguration.SiteCollectionList must not be null, since
        /// both are dereferenced here; each numbering column name falls back to a fixed default
        /// when its element is missing.
        /// </summary>
        internal CreateNewSiteCollection(
            SiteCollection siteCollection,
            string webAppUrl,
            SiteCollectionConfiguration siteCollectionConfiguration,
            string numberingListWebUrl,
            string numberingListTitle)
            : base(
                  numberingListWebUrl,
                  numberingListTitle)
        {
            _siteCollection = siteCollection;
            // Trailing slashes are trimmed so the later "/sites/" join has a single separator:
            // "A/" becomes "A".
            _webAppUrl = webAppUrl.TrimEnd('/');
            _createSitePropertiesList = siteCollectionConfiguration.CreateSitePropertiesList;
            ValidationDisabled = siteCollectionConfiguration.ValidationDisabled;
            ValidationModels = siteCollectionConfiguration.ValidationModels;
            LeafUrlPrefix = siteCollectionConfiguration.SiteCollectionLeafUrlPrefix ?? "";

            ItemNoFieldName = siteCollectionConfiguration.SiteCollectionList.ItemNoColumn ?? "mvItemNo";
            PrefixFieldName = siteCollectionConfiguration.SiteCollectionList.Prefix ?? "mvNumberPrefix";
            SuffixFieldName = siteCollectionConfiguration.SiteCollectionList.Suffix ?? "mvNumberSuffix";
            NumPositionFieldName = siteCollectionConfiguration.SiteCollectionList.NumPosition ?? "mvNumberPosition";
        }

        /// <summary>
        /// Returns (true, empty) on success, or (false, message) from the first failing step.
        /// createdSiteCollectionUrl is empty if Execute stops before creation, null if creation
        /// fails, and the new URL once creation succeeds, even when configuration then fails.
        /// progress must not be null; it receives values rising from 10 to 100.
        /// </summary>
        internal (bool, string) Execute(
            string name,
            string number,
            IProgress<(string, int)> progress,
            out string createdSiteCollectionUrl)
        {
            createdSiteCollectionUrl = "";

            progress.Report(("Creating Client", 10));
            if (!CommandUtility.TryCreateClient(out IProvisioningClient client))
            {
                return (false, "Failed to create provisioning client.\n" + "Please install the latest version of the MIVEREN extension.");
            }

            progress.Report(("Determining Site Collection Name and Number", 20));
            // numberProvidedByUser records whether the caller supplied the number, and the result
            // carries it on to decide whether the numbering list is updated.
            if (!TryDetermineNameAndNumber(name, number, out bool numberProvidedByUser, out string siteCollectionTitle, out string siteCollectionNumber))
            {
                return (false, "Failed to determine the new site's name and number.");
            }

            progress.Report(("Running Post Validation", 30));
            if (!TryRunPostValidationCommands(siteCollectionTitle, siteCollectionNumber, numberProvidedByUser, out PostValidationResult postValidationResult))
            {
                return (false, "Failed to run post validation commands.");
            }
            // Title and URL are taken from the post-validation result, not from the raw name and
            // number.
            _siteCollection.Title = postValidationResult.Name;
            // Slashes around the leaf are trimmed: web app "A" and leaf "/P100/" give
            // "A/sites/P100".
            _siteCollection.Url = _webAppUrl + "/sites/" + postValidationResult.LeafUrl.Trim('/');

            progress.Report(("Checking Site Collection", 40));
            // This check runs before the numbering list update, so a clashing URL returns without
            // changing the list.
            if (CheckExists())
            {
                return (false, "A site collection already exists with the same '" + _siteCollection.Url + "' URL.");
            }

            // Only a number that the user did not supply is written back to the numbering list.
            if (!postValidationResult.NumberProvidedByUser &&
                !TryUpdateNumberingList(postValidationResult))
            {
                return (false, "Failed to update numbering list.");
            }

            progress.Report(("Creating Site Collection", 50));
            if (!TryCreateSiteCollection(client, out createdSiteCollectionUrl))
            {
                return (false, "Failed to create site collection.");
            }

            if (!TryConfigureSiteCollection(client, createdSiteCollectionUrl, progress))
            {
                return (false, "Failed to configure site collection.");
            }

            progress.Report(("Finished", 100));

            return (true, string.Empty);
        }

        private bool CheckExists()
        {
            return RestRequests.CheckSiteExists(_siteCollection.Url);
        }

        /// <summary>
        /// Sends the prepared SiteCollection with the fixed package and create option. On success
        /// it returns the first result component's URL without its trailing slash. An unsuccessful
        /// result gives null and false, and so does any exception, which is logged first.
        /// </summary>
        private bool TryCreateSiteCollection(
            IProvisioningClient client,
            out string createdSiteCollectionUrl)
        {
            try
            {
                _siteCollection.PackageKey = PackageKey;
                _siteCollection.OptionKey = "MV_Generic_Create_SiteCollection";

                IResult result = client.CreateSiteCollection(_siteCollection);

                if (result.Successful)
                {
                    // Expects at least one component on success; an empty list throws and is
                    // handled by the catch below.
                    createdSiteCollectionUrl = result.ResultComponents[0].Url.TrimEnd('/');
                    return true;
                }
                else
                {
                    createdSiteCollectionUrl = null;
                    return false;
                }
            }
            catch (Exception exception)
            {
                Logging.LogError(exception);
                createdSiteCollectionUrl = null;
                return false;
            }
        }

        /// <summary>
        /// Applies the add options to the created site in a fixed order, each under the same
        /// package key; the site properties list is added only when the configuration asks for it.
        /// The return values of the calls are not inspected, so false comes only from a thrown
        /// exception, which is logged and skips the remaining calls.
        /// </summary>
        private bool TryConfigureSiteCollection(
            IProvisioningClient client,
            string createdSiteCollectionUrl,
            IProgress<(string, int)> progress)
        {
            try
            {
                progress.Report(("Configuring Site Collection", 60));
                client.AddToSiteCollection(
                    new AddToSiteCollection
                    {
                        OptionKey = "MV_Generic_Add_SiteCollection",
                        PackageKey = PackageKey,
                        Url = createdSiteCollectionUrl
                    });

                progress.Report(("Creating Site List", 70));
                client.AddToSiteCollection(
                    new AddToSiteCollection
                    {
                        OptionKey = "MV_Generic_Site_List_Add_SiteCollection",
                        PackageKey = PackageKey,
                        Url = createdSiteCollectionUrl
                    });

                progress.Report(("Creating Library List", 80));
                client.AddToSiteCollection(
                    new AddToSiteCollection
                    {
                        OptionKey = "MV_Generic_Library_List_Add_SiteCollection",
                        PackageKey = PackageKey,
                        Url = createdSiteCollectionUrl
                    });

                progress.Report(("Creating DocSet List", 90));
                client.AddToSiteCollection(
                    new AddToSiteCollection
                    {
                        OptionKey = "MV_Generic_DocSet_List_Add_SiteCollection",
                        PackageKey = PackageKey,
                        Url = createdSiteCollectionUrl
                    });

                if (_createSitePropertiesList)
                {
                    progress.Report(("Creating MV Site Properties List", 95));
                    client.AddToSiteCollection(
                        new AddToSiteCollection
                        {
                            OptionKey = "MV_Generic_Site_Properties_List_Add_SiteCollection",
                            PackageKey = PackageKey,
                            Url = createdSiteCollectionUrl
                        });
                }

                return true;
            }
            catch (Exception exception)
            {
                Logging.LogError(exception);
                return false;
            }
        }

        /// <summary>
        /// Package key used by the create request and by every add request.
        /// </summary>
        private const string PackageKey = "MV_Generic";

        /// <summary>
        /// Filled in by Execute and TryCreateSiteCollection before it is passed to the client.
        /// </summary>
        private readonly SiteCollection _siteCollection;
        private readonly string _webAppUrl;
        private readonly bool _createSitePropertiesList;
    }
}
