/*
 * Creates a document library from a stored template in a fixed sequence, reporting progress at
 * each stage. Execute loads the chosen library definition and optional folder structure, validates
 * the template XML, determines the name and number and runs post-validation. It then rejects
 * clashing titles or URLs, updates the numbering list when the user gave no number, and finally
 * builds the list over an authenticated client context. Each step signals failure by returning
 * false, and Execute stops at the first failure with a short message. The constructor copies the
 * numbering column names from the library configuration into inherited properties.
 */
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.Helpers;
using RallaVik.DMF.CommandExtensions.NewLibrary.Utilities;
using RallaVik.DMF.CommandExtensions.NewLibrary.Web;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Interop;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.CreateLibrary
{
  internal partial class CreateNewLibrary : CreateNewBase
  {
    private readonly TreeItemTypes _baseItemType;
    private readonly string _webUrl;
    public ExtendedProperty UserExtendedProperty { get; set; }
    public string LibraryUser { get; set; }

    internal CreateNewLibrary(
      TreeItemTypes baseItemType,
      string webUrl,
      LibraryConfiguration libraryConfiguration,
      List<ValidationModel> selectedValidationModels,
      string numberingListWebUrl,
      string numberingListTitle)
      : base(numberingListWebUrl, numberingListTitle)
    {
      _baseItemType = baseItemType;
      _webUrl = webUrl;

      ValidationDisabled = libraryConfiguration.ValidationDisabled;
      ValidationModels = selectedValidationModels;

      LeafUrlPrefix = libraryConfiguration.LibraryLeafUrlPrefix ?? string.Empty;

      // Falls back to fixed column names when the configuration leaves any of these four unset.
      ItemNoFieldName = libraryConfiguration.LibraryList.ItemNoColumn ?? "mvItemNo";
      PrefixFieldName = libraryConfiguration.LibraryList.Prefix ?? "mvNumberPrefix";
      SuffixFieldName = libraryConfiguration.LibraryList.Suffix ?? "mvNumberSuffix";
      NumPositionFieldName = libraryConfiguration.LibraryList.NumPosition ?? "mvNumberPosition";
    }

    /// <summary>
    /// Returns (true, empty string) on success. Progress runs 10, 20, 30, 40, 50, 60 and then 100.
    /// A failure returns the message of the step that failed, and no further progress is reported.
    /// </summary>
    internal (bool success, string errorMsg) Execute(string libraryName, string libraryNumber, string selectedLibraryOptionName, string selectedFolderStructureOptionName, IProgress<(string label, int progress)> progress)
    {
      progress.Report(("Loading Data", 10));

      if (!TryGetLibraryDefinitions(selectedLibraryOptionName, selectedFolderStructureOptionName, out Library library, out FolderStructure folderStructure))
        return (false, "Failed to load library definitions.");

      progress.Report(("Validating Data", 20));

      if (!LibraryHelper.TryValidateXml(library, selectedLibraryOptionName))
        return (false, "XML invalid.");

      progress.Report(("Determining Library Name and Number", 30));

      if (!TryDetermineNameAndNumber(libraryName, libraryNumber, out bool numberProvidedByUser, out string chosenTitle, out string chosenNumber))
        return (false, "Failed to determine the new library's name and number.");

      progress.Report(("Running Post Validation", 40));

      if (!TryRunPostValidationCommands(chosenTitle, chosenNumber, numberProvidedByUser, out PostValidationResult result))
        return (false, "Failed to run post validation commands.");

      progress.Report(("Checking Library", 50));

      // Checked before the numbering list is touched, so a clash leaves that list unchanged.
      if (CheckExists(result))
        return (false, $"A library or site already exists with the same '{result.Name}' title or '{result.LeafUrl}' leaf URL.");

      // Only numbers that the user did not supply are written back to the numbering list.
      if (!result.NumberProvidedByUser)
        if (!TryUpdateNumberingList(result))
          return (false, "Failed to update library numbering list.");

      progress.Report(("Creating Library", 60));

      if (!TryCreateLibrary(result, library, folderStructure))
        return (false, "Failed to create or configure the library.");

      progress.Report(("Finished", 100));

      return (true, string.Empty);
    }

    /// <summary>
    /// Name matching is exact and case-sensitive, and the first match wins when names repeat. A
    /// library definition without a Name attribute throws here instead of returning false.
    /// </summary>
    private static bool TryGetLibraryDefinitions(string selectedLibraryOptionName, string selectedFolderStructureOptionName, out Library library, out FolderStructure folderStructure)
    {
      var libraries = Serializer.DeserialiseFile<Libraries>(FilePaths.NewLibrariesStorePath, true);
      if (libraries == null)
      {
        library = null;
        folderStructure = null;
        Logging.LogError($"Failed to deserialise the '{FilePaths.NewLibrariesStorePath}' file.");
        return false;
      }

      library = libraries.LibraryCollection.FirstOrDefault(lib => lib.Name.Equals(selectedLibraryOptionName));
      if (library == null)
      {
        folderStructure = null;
        Logging.LogError($"The selected '{selectedLibraryOptionName}' library does not have a library definition by the name of '{selectedLibraryOptionName}' in the '{FilePaths.NewLibrariesStorePath}' file.");
        return false;
      }

      // A null folder-structure name skips the contents file entirely and still succeeds, with
      // folderStructure set to null.
      if (selectedFolderStructureOptionName != null)
      {
        var libraryContents = Serializer.DeserialiseFile<LibraryContents>(FilePaths.NewLibraryContentsStorePath, true);
        if (libraryContents == null)
        {
          folderStructure = null;
          Logging.LogError($"Failed to deserialise the '{FilePaths.NewLibraryContentsStorePath}' file.");
          return false;
        }

        folderStructure = libraryContents.FolderStructures.FirstOrDefault(fs => fs.Name.Equals(selectedFolderStructureOptionName));
        if (folderStructure == null)
        {
          folderStructure = null;
          Logging.LogError($"The selected '{selectedFolderStructureOptionName}' content does not have a folder structure definition by the name of '{selectedFolderStructureOptionName}' in the '{FilePaths.NewLibraryContentsStorePath}' file.");
          return false;
        }
      }
      else
      {
        folderStructure = null;
      }

      return true;
    }

    /// <summary>
    /// True if any of three REST checks hits: a site at the leaf URL, a library with the title, or
    /// a library at the leaf URL. Evaluation stops at the first hit.
    /// </summary>
    private bool CheckExists(PostValidationResult result) => RestRequests.CheckSiteUrlExists(_webUrl, result.LeafUrl) || RestRequests.CheckLibraryTitleExists(_webUrl, result.Name) || RestRequests.CheckLibraryUrlExist(_webUrl, result.LeafUrl);

    /// <summary>
    /// Any exception, including one from parsing the template, is logged and reported as false. A
    /// step that returns false leaves whatever earlier steps created in place, because nothing here
    /// removes the new list.
    /// </summary>
    private bool TryCreateLibrary(PostValidationResult result, Library library, FolderStructure folderStructure)
    {
      try
      {
        var listInstance = library.GetListInstance();
        if (listInstance == null)
        {
          Logging.LogError("List instance not supplied.");
          return false;
        }

        // Set the new Title and LeafName

        listInstance.Title = result.Name;
        // The template's own Title and Url are replaced with the post-validation name and leaf
        // URL, so one template can produce many libraries.
        listInstance.LeafUrl = result.LeafUrl;

        // Blocks on the asynchronous authentication to get a context, which is disposed when the
        // block ends, on success and on early return alike.
        using (var context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(_webUrl)))
        {
          // Create the new list

          var list = context.CreateList(listInstance);

          // Update the new list's basic properties

          context.UpdateListProperties(list, listInstance);

          // Create required content types

          if (!context.TryCreateListContentTypes(list, listInstance))
            return false;

          // Update the list's content type properties e.g. default content type

          if (!context.TryUpdateLibraryContentTypeProperties(list, library.ContentTypes))
            return false;

          // Set up the list's views

          if (!context.TryUpdateListViews(list, listInstance))
            return false;

          // Update fields

          UpdateLibraryFields(context, list, listInstance);

          // Create content

          if (folderStructure != null)
            context.CreateLibraryContent(list, folderStructure);


          // Reached only when every step has succeeded; folder content is added only when a folder
          // structure was chosen.
          return true;
        }
      }
      catch (Exception ex)
      {
        Logging.LogError(ex);
        return false;
      }
    }
  }
}
