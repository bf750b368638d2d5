using System;
using System.Linq;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.Interop;
using LibraryFilePaths = RallaVik.DMF.CommandExtensions.NewLibrary.Utilities.FilePaths;

namespace RallaVik.DMF.CommandExtensions.NewSite.CreateSite
{
    internal partial class CreateNewSite
    {
        private const string DocumentLibraryUrl = "Shared Documents";

        /// <summary>
        /// Removes the default document library the site template creates; a failure is only logged.
        /// </summary>
        private static void DeleteDocumentLibrary(string siteUrl)
        {
            try
            {
                using (var context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(siteUrl)))
                {
                    context.Load(context.Web.Lists);
                    context.ExecuteQuery();
                    var library = context.Web.Lists.AsEnumerable().FirstOrDefault(l => l.RootFolder?.Name == DocumentLibraryUrl);
                    if (library == null)
                    {
                        return;
                    }

                    library.DeleteObject();
                    context.ExecuteQuery();
                }
            }
            catch (Exception ex)
            {
                Logging.LogError($"Failed to delete the document library of the site '{siteUrl}'. {ex}");
            }
        }

        /// <summary>
        /// The list definition named after the list in the library definitions (NewLibraries.xml).
        /// </summary>
        private static bool TryGetListInstance(string listName, out ListInstance listInstance)
        {
            var libraries = Serializer.DeserialiseFile<Libraries>(LibraryFilePaths.NewLibrariesStorePath, false);
            listInstance = libraries?.LibraryCollection.FirstOrDefault(l => string.Equals(l.Name, listName, StringComparison.OrdinalIgnoreCase))?.GetListInstance();
            if (listInstance == null)
            {
                Logging.LogError($"The new site extension - no library definition named '{listName}' in '{LibraryFilePaths.NewLibrariesStorePath}'.");
                return false;
            }

            return true;
        }
    }
}
