/*
 * Updates an existing document library on a site so that it matches a library definition,
 * reporting progress as it goes. Execute first validates the definition with
 * LibraryHelper.TryValidateXml and only then calls TryUpdateLibrary. TryUpdateLibrary opens an
 * authenticated client context for the stored web URL, finds the library by name, and applies list
 * properties, content types, content type properties and views in that order. Each stage returns
 * false on failure, so the caller gets a success flag plus a short message naming the stage that
 * failed.
 */
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.ViewModel;
using RallaVik.DMF.CommandExtensions.NewLibrary.Web;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.NewLibrary.Helpers;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.CreateLibrary
{
    internal class UpdateLibrary
    {
        /// <summary>
        /// Site URL used for the authenticated context and the title of the library looked up on
        /// that site; both are fixed at construction.
        /// </summary>
        private readonly string _webUrl;
        private readonly string _libraryName;

        public UpdateLibrary(string webUrl, string libraryName)
        {
            _webUrl = webUrl;
            _libraryName = libraryName;
        }

        internal (bool OperationSuccessful, string CurrentAction) Execute(
            string selectedLibraryOptionName,
            Library libraryDefinition,
            List<LibraryViewOption> libraryViewOptions,
            IProgress<(string Status, int ProgressPercentage)> progress)
        {
            if (libraryViewOptions == null)
            {
                throw new ArgumentNullException(nameof(libraryViewOptions));
            }

            // Progress is reported before each stage, so after a failure the last value shown
            // belongs to the failing stage: 20 for validation, 40 for the update.
            progress.Report(("Validating Data", 20));
            if (!LibraryHelper.TryValidateXml(libraryDefinition, selectedLibraryOptionName))
            {
                return (false, "XML invalid.");
            }

            progress.Report(("Updating Library", 40));
            if (!TryUpdateLibrary(libraryDefinition, libraryViewOptions))
            {
                return (false, "Failed to update the library.");
            }

            progress.Report(("Finished", 100));
            return (true, string.Empty);
        }

        private bool TryUpdateLibrary(Library library, List<LibraryViewOption> libraryViewOptions)
        {
            try
            {
                ListInstance listInstance = library.GetListInstance();

                if (listInstance == null)
                {
                    Logging.LogError("List instance not supplied.");
                    return false;
                }

                // The async authentication call is run synchronously here, and the context is
                // disposed however the block is left.
                using (ClientContext webContext = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(_webUrl)))
                {
                    List list;
                    // A missing library ends the update with false before any property or view is
                    // touched.
                    if (!webContext.TryGetList(_libraryName, out list))
                    {
                        return false;
                    }

                    // The stages run in a fixed order, and the first one that returns false skips
                    // all later ones.
                    webContext.UpdateListProperties(list, listInstance);

                    if (!webContext.TryUpdateLibraryContentTypes(list, listInstance))
                    {
                        return false;
                    }

                    if (!webContext.TryUpdateLibraryContentTypeProperties(list, library.ContentTypes))
                    {
                        return false;
                    }

                    if (!webContext.TryUpdateListViews(list, listInstance, libraryViewOptions))
                    {
                        return false;
                    }

                    return true;
                }
            }
            catch (Exception ex)
            {
                // Any exception, including one from authentication, is logged and turned into
                // false, so Execute reports "Failed to update the library."
                Logging.LogError(ex);
                return false;
            }
        }
    }
}
