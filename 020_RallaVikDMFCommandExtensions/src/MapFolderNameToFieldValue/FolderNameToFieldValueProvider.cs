/*
 * Fills columns on a new upload with values taken from the names of the folders it is saved into.
 * OnInitialized may reload settings, runs prerequisite checks, then hands off to ApplyMetadata.
 * ApplyMetadata keeps the configured maps whose content type and field names appear in the
 * prompter's metadata, and skips work when the folder depth cannot suit any map. It then fetches
 * the destination folder's list data over the SharePoint REST API and filters the maps by parent
 * folder, container, list, site and host. Each field converts a folder path segment by its field
 * type and writes the result to the pending items and the discovered metadata. Settings live in
 * one static field that every call reads and that is swapped when the configuration changes.
 */
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Utilities;
using Microsoft.SharePoint.Client.Taxonomy;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace RallaVik.DMF.CommandExtensions.MapFolderNameToFieldValue
{
    [DMFExtension(
        typeof(IMetadataProvider),
        Name = "Map Folder Name to Field Value",
        Version = "1.0.14.0",
        RequiresLicence = false,
        ConfigurationFiles = new[] { "Extensions\\MapFolderNameToFieldValue\\configuration.json.config" })]
    public partial class FolderNameToFieldValueProvider : IMetadataProvider
    {
        // The extension attribute read from this class. It is handed to the configuration update
        // check so that check can tell whether this extension's settings file changed.
        private static readonly IDMFExtension s_extension = Attribute.GetCustomAttribute(typeof(FolderNameToFieldValueProvider), typeof(DMFExtensionAttribute)) as DMFExtensionAttribute;

        // Settings shared by every call. SettingsAreValid gates all processing, FieldMappings
        // supplies the candidate maps, and EnableMultipleMapping decides whether more than one map
        // per content type may apply.
        private static ProviderSettings s_settings = new ProviderSettings();

        #region IMetadataProvider Members

        // Entry point for the whole pipeline. Every exception is caught and logged here, so a
        // failure anywhere below, including malformed field XML or a failed request, leaves the
        // upload to continue without the folder values.
        public void OnInitialized(IMetadataPrompter prompter)
        {
            try
            {
                Logging.LogInformation("FolderNameToFieldValue Initializing");
                // The reload has to run before PrerequisiteCheck, because that check reads
                // SettingsAreValid from s_settings.
                if (DMFConfigurationUtility.IsConfigUpdated(s_extension))
                {
                    Logging.LogInformation("Updating config.");
                    ReloadConfiguration();
                }

                if (!PrerequisiteCheck(prompter))
                {
                    Logging.LogInformation("Failed PrerequisiteCheck.");
                    return;
                }
                ApplyMetadata(prompter);
            }
            catch (Exception ex)
            {
                Logging.LogError("Error - FolderNameToFieldValue Extension Failed on Initialized");
                Logging.LogError(ex);
            }
        }


        // These hooks do no work. OnValidateProfiling always returns true, so this provider never
        // blocks profiling.
        public void OnAfterProfiling(IMetadataPrompter prompter) { }
        
        public bool OnValidateProfiling(IMetadataPrompter prompter)
        {
            return true;
        }

        public void OnNewUpload(IFileUploader uploader) { }

        public void OnOfficeFileSave(IOfficeFileSave fileSave) { }

        #endregion

        // Replaces the whole settings object instead of changing it in place, so later reads of
        // s_settings only see the new instance.
        private static void ReloadConfiguration()
        {
            s_settings = new ProviderSettings();
        }

        // Only a new upload or creation that has property discovery and is not a copy or move
        // qualifies, and then only when the current settings are valid. Each rejection is logged
        // with its reason.
        private static bool PrerequisiteCheck(IMetadataPrompter prompter)
        {
            if (!prompter.IsNew)
            {
                Logging.LogInformation("Is not new upload or creation event.");
                return false;
            }

            if (prompter.PropertyDiscovery == null)
            {
                Logging.LogInformation("Invalid PropertyDiscovery.");
                return false;
            }

            if (prompter.PropertyDiscovery.IsCopyOrMove)
            {
                Logging.LogInformation("Is CopyOrMove event.");
                return false;
            }

            return s_settings.SettingsAreValid;
        }

        // Each step can end the run early: when no map fits the content types, when the folder
        // depth rules out every map, when folder data cannot be fetched, or when no map passes the
        // location filters.
        private static void ApplyMetadata(IMetadataPrompter prompter)
        {
            Logging.LogInformation("ApplyMetadata Start.");

            var contentTypes = GetContentTypesForLocation(prompter);

            // Only check Content Types for eligible ContentTypeMaps as they will be used in match request.
            var potentialFieldMapsResult = GetPotentialFieldMapsFromSettings(prompter, contentTypes);
            var potentialFieldMapsPerContentType = potentialFieldMapsResult.Item1;
            var allPotentialFieldMaps = potentialFieldMapsResult.Item2;

            // No Potential Maps contained in settings, just return and continue upload.
            if (!potentialFieldMapsPerContentType.Any())
            {
                Logging.LogInformation("No potential maps found, no need to make additional requests to determine Metadata values.");
                return;
            }
            
            // Trailing slashes are trimmed from both URLs so the segment counts in
            // CheckForRedundantUploadLocation compare like with like.
            var destinationUrl = prompter.DestinationUrl.TrimEnd('/');
            var webUrl = prompter.List.ParentWebURL.TrimEnd('/');

            var uploadLocationCheckResult = CheckForRedundantUploadLocation(destinationUrl, webUrl, allPotentialFieldMaps);
            var loadParentFolderContentType = uploadLocationCheckResult.Item1;
            var couldPathContainCorrectSegmentCount = uploadLocationCheckResult.Item2;

            if (!couldPathContainCorrectSegmentCount)
            {
                Logging.LogInformation("No possible location match. Metadata values will not be set.");
                return;
            }

            var containerData = GetContainerDataFromUploadLocation(webUrl, destinationUrl, loadParentFolderContentType);
            // A null anywhere on this chain means the request failed or returned no list. The
            // later steps read ParentList.RootFolder and ParentWeb, so they cannot run.
            if (containerData?.ListItemAllFields?.ParentList == null)
            {
                Logging.LogInformation("Could not retrieve upload location Container information. Metadata values will not be set.");
                return;
            }

            var list = prompter.List;
            var host = new Uri(list.ParentWebURL.TrimEnd('/')).GetLeftPart(UriPartial.Authority).TrimEnd('/');
            // ParentWeb is filled in from the prompter's list web ID because the request does not
            // select it. GetResultingMapValue reads ParentWeb.Id when deciding which web a lookup
            // list lives on.
            containerData.ListItemAllFields.ParentList.ParentWeb = new IdData { Id = list.webID.ToString() };

            var webServerRelativeUrl = list.WebServerRelativeURL.TrimEnd('/');
            // An empty relative URL stands for the root site, so it becomes "/". CheckMapFilter
            // rejects an empty key even when the filter is empty, so leaving it empty would drop
            // every map.
            webServerRelativeUrl = string.IsNullOrEmpty(webServerRelativeUrl) ? "/" : webServerRelativeUrl;

            var contentTypeMapsToApply = GetFieldMapForEvent(host, webServerRelativeUrl, list.Title, containerData, potentialFieldMapsPerContentType);
            if (!contentTypeMapsToApply.Any())
            {
                Logging.LogInformation("No matching ContentTypeMap. Metadata values will not be set.");
                return;
            }

            // Maps are applied from last to first. SetValues overwrites earlier writes, so when
            // two maps set the same field, the map that comes earlier in the list wins.
            for (var i = contentTypeMapsToApply.Count - 1; i >= 0; i--)
            {
                ApplyFieldMapValues(prompter, containerData, contentTypeMapsToApply[i]);
            }

            Logging.LogInformation("ApplyMetadata End.");
        }
        
        // Builds one REST call that returns the folder's list item, its content type, and the
        // parent list with its root folder. Parent folder data is added only when asked for, and
        // FieldMapPassesFilters needs it for IsMapSubFolder maps.
        private static ContainerData GetContainerDataFromUploadLocation(string webUrl, string destinationUrl, bool loadParentFolderContentType)
        {
            Logging.LogInformation("Sending request to retrieve location data.");
            
            var expand = $"{"ListItemAllFields,"}{"ListItemAllFields/ContentType,"}{"ListItemAllFields/ParentList,"}{"ListItemAllFields/ParentList/RootFolder"}";
            var select = $"{"ListItemAllFields/ContentTypeId,"}{"ListItemAllFields/ContentType/Name,"}{"ListItemAllFields/ParentList,"}{"ListItemAllFields/ParentList/RootFolder,"}{"ListItemAllFields/ParentList/RootFolder/ServerRelativeUrl"}";
            if (loadParentFolderContentType)
            {
                expand += $",ParentFolder,ParentFolder/ListItemAllFields,ParentFolder/ListItemAllFields/ContentType";
                select += $",ParentFolder,ParentFolder/ListItemAllFields,ParentFolder/ListItemAllFields/ContentTypeId,ParentFolder/ListItemAllFields/ContentType/Name";
            }

            var customQueryOptions = "?$expand=" + expand + "&$select=" + select;
            var serverRelativeUrl = DMFUrlUtility.GetServerRelativeUrl(destinationUrl);
            var encodedFolderUrl = DMFUrlUtility.EscapeAndEncodeUrlComponent(serverRelativeUrl);

            // The folder path is passed as the @v alias parameter. The path-based endpoint is used
            // only where special characters in paths are supported, and the URL-based endpoint
            // otherwise.
            var url = DMFUrlUtility.SupportsSpecialCharactersInPath(webUrl) ? 
                $"{webUrl}/_api/web/GetFolderByServerRelativePath(DecodedUrl=@v){customQueryOptions}&@v='{encodedFolderUrl}'" : 
                $"{webUrl}/_api/web/GetFolderByServerRelativeUrl(@v){customQueryOptions}&@v='{encodedFolderUrl}'";

            var containerData = RequestHelper.Get<ContainerData>(webUrl, url);
            if (containerData == null)
            {
                Logging.LogWarning("Failed to deserialized from web request.");
                return null;
            }
            Logging.LogInformation("Request completed.");
            // The server-relative destination is stored on the result, because
            // GetListRelativeSavePathSegments later compares it with the list's root folder URL.
            containerData.ServerRelativeUrl = serverRelativeUrl;
            return containerData;
        }
        
        private static (bool, bool) CheckForRedundantUploadLocation(string destinationUrl, string webUrl, IList<ContentTypeMap> potentialMaps)
        {
            Logging.LogInformation("Checking location for potentially redundant requests.");

            var destinationCount = destinationUrl.Split(new[] { "/" }, StringSplitOptions.None).Length;
            var webUrlCount = webUrl.Split(new[] { "/" }, StringSplitOptions.None).Length;

            // Is /Shared Documents Root?
            if (destinationCount - 1 <= webUrlCount)
            {
                Logging.LogInformation("Uploading to Library root folder.");
                return (false, false);
            }
            
            var couldBeSubfolder = destinationCount - 3 >= webUrlCount;
            // A map needs a parent container when it has parent filters or names more than one
            // field, because both depend on at least two folder levels.
            var allMapsRequireParentContainer = potentialMaps.All(m => m.ContainerParentFilters.Any() || m.FieldInternalNames.Count > 1);

            Logging.LogInformation($"couldBeSubfolder:{couldBeSubfolder} allMapsRequireParentContainer:{allMapsRequireParentContainer}");

            // With only one folder level below the library, no map that needs a parent can apply,
            // so the folder request is skipped altogether.
            if (!couldBeSubfolder && allMapsRequireParentContainer)
            {
                Logging.LogInformation("All maps contain parent filters and hence must be in a 2 level deep (at least) folder structure.");
                return (false, false);
            }

            return (couldBeSubfolder, true);
        }

        // Works out the folder segments once, then filters each content type's maps against them.
        // When multiple mapping is off, at most one map per content type is kept. Content types
        // are visited in dictionary order.
        private static IList<ContentTypeMap> GetFieldMapForEvent(string host, string webServerRelativeUrl, string listTitle, ContainerData containerData, IDictionary<ISPContentType, IList<ContentTypeMap>> potentialMapsCollection)
        {
            Logging.LogInformation("Retrieving ContentTypeMaps to be applied.");

            if (!GetListRelativeSavePathSegments(containerData, out var savePathSegments))
            {
                Logging.LogInformation("No save path segments returned");
                return new List<ContentTypeMap>();
            }

            var maps = new List<ContentTypeMap>();
            foreach (var contentTypeEntry in potentialMapsCollection)
            {
                var mapsToApply = FilterMaps(savePathSegments.Length, host, webServerRelativeUrl, listTitle, containerData, contentTypeEntry.Value);
                if (!mapsToApply.Any()) continue;

                var mapsToAdd = s_settings.EnableMultipleMapping ? mapsToApply : new List<ContentTypeMap> { mapsToApply.First() };
                maps.AddRange(mapsToAdd);
            }

            Logging.LogInformation($"ContentTypeMaps count:{maps.Count}.");
            return maps;
        }

        // Returns content types in ContentTypeOrder order and drops any ID that has no match in
        // prompter.ContentTypes. A null or empty order gives an empty list, and the caller then
        // stops early.
        private static IList<ISPContentType> GetContentTypesForLocation(IMetadataPrompter prompter)
        {
            Logging.LogInformation("GetContentTypesForLocation");
            var contentTypes = new List<ISPContentType>();
            if (prompter.ContentTypeOrder == null || !prompter.ContentTypeOrder.Any())
            {
                Logging.LogInformation("No ContentTypeOrder ContentTypes");
                return contentTypes;
            }

            foreach (var contentTypeId in prompter.ContentTypeOrder)
            {
                var contentType = prompter.ContentTypes.FirstOrDefault(ct => ct.Id.Equals(contentTypeId));

                if (contentType != null)
                {
                    contentTypes.Add(contentType);
                }
            }
            return contentTypes;
        }

        // Returns each content type with its matching maps, plus a flat list of those maps without
        // duplicates for the depth check. Content types with no maps are left out, so an empty
        // dictionary means there is nothing to do.
        private static (IDictionary<ISPContentType, IList<ContentTypeMap>>, IList<ContentTypeMap>) GetPotentialFieldMapsFromSettings(IMetadataPrompter prompter, IList<ISPContentType> contentTypes)
        {
            Logging.LogInformation($"ContentTypes count:{contentTypes.Count}");
            var potentialFieldMaps = new Dictionary<ISPContentType, IList<ContentTypeMap>>();
            var allPotentialFieldMaps = new List<ContentTypeMap>();
            foreach (var contentType in contentTypes)
            {
                var maps = GetPotentialFieldMapsFromSettings(prompter, contentType.Name);

                if (!maps.Any()) continue;
                
                potentialFieldMaps.Add(contentType, maps);

                foreach (var map in maps)
                {
                    // Keeps a map from being listed twice when more than one content type returns
                    // it.
                    if (!allPotentialFieldMaps.Contains(map))
                    {
                        allPotentialFieldMaps.Add(map);
                    }
                }
            }
            return (potentialFieldMaps, allPotentialFieldMaps);
        }

        // Disabled maps are skipped, and settings order is kept. That order decides which map
        // counts as first when multiple mapping is off.
        private static IList<ContentTypeMap> GetPotentialFieldMapsFromSettings(IMetadataPrompter prompter, string contentTypeName)
        {
            var fieldMaps = new List<ContentTypeMap>();
            foreach (var map in s_settings.FieldMappings)
            {
                if (map.Disabled) continue;
                if (MapMatchesPrompterMetadata(prompter.PropertyDiscovery.Metadata, contentTypeName, map))
                {
                    fieldMaps.Add(map);
                }
            }
            return fieldMaps;
        }

        // Drops any map that names more fields than there are folder segments, as well as any map
        // that fails the location filters. When multiple mapping is off, it returns right after
        // the first map that passes.
        private static IList<ContentTypeMap> FilterMaps(int savePathSegmentCount, string host, string webServerRelativeUrl, string listTitle, ContainerData containerData, IEnumerable<ContentTypeMap> mapsToFilter)
        {
            var filteredMaps = new List<ContentTypeMap>();
            foreach (var map in mapsToFilter)
            {
                // Example: a map with 3 field names cannot apply to a file saved in Docs/A/B,
                // which has only 2 segments.
                if (map.FieldInternalNames.Count > savePathSegmentCount) continue;
                if (!FieldMapPassesFilters(map, host, webServerRelativeUrl, listTitle, containerData)) continue;

                filteredMaps.Add(map);

                if (!s_settings.EnableMultipleMapping)
                {
                    return filteredMaps;
                }
            }
            return filteredMaps;
        }

        // A map matches only when its content type name equals the given one and that content
        // type's metadata holds every field the map names. Entries can read "Name=Format", and
        // only the part before the first "=" is compared. Blank entries are skipped, and a map
        // made only of blank entries does not match. Example: ["Region","Due=yyyyMM"] needs both a
        // Region field and a Due field.
        private static bool MapMatchesPrompterMetadata(IEnumerable<IMetadata> metadata, string contentTypeName, ContentTypeMap map)
        {
            if (map.ContentTypeName != contentTypeName) return false;

            var current = metadata.FirstOrDefault(x => x.ContentType.Name == map.ContentTypeName);
            if (current == null)
            {
                return false;
            }

            var valueFound = false;
            foreach (var entry in map.FieldInternalNames)
            {
                var name = entry;

                if (string.IsNullOrWhiteSpace(name))
                {
                    continue;
                }

                var index = entry.IndexOf("=", StringComparison.OrdinalIgnoreCase);
                // Only an "=" after the first character splits the entry. An entry that starts
                // with "=" is compared whole.
                if (index > 0)
                {
                    name = entry.Substring(0, index);
                    if (string.IsNullOrWhiteSpace(name))
                    {
                        continue;
                    }
                }

                var result = current.FieldValues.Any(x => name.Equals(x.Field.Name));
                if (!result)
                {
                    // Need to have all values defined in the Map key present.
                    return false;
                }

                valueFound = true;
            }

            return valueFound;
        }

        // Checks run in a fixed order: parent folder content type (only for IsMapSubFolder maps),
        // container content type, list title, site URL, then host. The first failure rejects the
        // map. Parent data is present only when CheckForRedundantUploadLocation asked for it, so a
        // missing parent also rejects the map.
        private static bool FieldMapPassesFilters(ContentTypeMap potentialMap, string host, string webServerRelativeUrl, string listTitle, ContainerData containerData)
        {
            if (potentialMap.IsMapSubFolder)
            {
                var parentFolderContentType = containerData.ParentFolder?.ListItemAllFields?.ContentType;
                if (parentFolderContentType == null) return false;

                if (!CheckMapFilter(potentialMap.ContainerParentFilters, parentFolderContentType.Name)) return false;
            }

            if (!CheckMapFilter(potentialMap.ContainerFilters, containerData.ListItemAllFields.ContentType.Name)) return false;

            if (!CheckMapFilter(potentialMap.ListFilters, listTitle)) return false;

            if (!CheckMapFilter(potentialMap.SiteFilters, webServerRelativeUrl)) return false;

            if (!CheckMapFilter(potentialMap.HostFilters, host)) return false;

            return true;
        }

        // The filter maps a key to include (true) or exclude (false). A listed key returns its own
        // flag. An unlisted key fails when any include entry exists and passes otherwise. Example:
        // {"Docs":true} lets only "Docs" through, while {"Archive":false} rejects "Archive" and
        // passes everything else. An empty key always fails.
        private static bool CheckMapFilter(IReadOnlyDictionary<string, bool> filter, string key)
        {
            // Filter has no value, ignore.
            if (string.IsNullOrEmpty(key)) return false;

            // No value set, all positive.
            if (filter.Count == 0) return true;

            if (filter.ContainsKey(key)) return filter[key];

            // If dictionary contains a true value, return false since value not found.
            if (filter.Any(f => f.Value)) return false;

            // No true conditions found, return true.
            return true;
        }

        // Each field name in the map gets its own path prefix. Example with segments
        // ["North","Sales","Q1"]: in a two-field map, field 0 uses ["North"] and field 1 uses
        // ["North","Sales"]. A one-field map uses the full path, so it matches on "Q1".
        // Multi-field maps therefore read from the top folders down, not from the deepest folder.
        private static void ApplyFieldMapValues(IMetadataPrompter prompter, ContainerData containerData, ContentTypeMap contentTypeMap)
        {
            Logging.LogInformation("Retrieving and applying Values.");

            var list = prompter.List;
            var count = contentTypeMap.FieldInternalNames.Count;

            if (!GetListRelativeSavePathSegments(containerData, count, out var savePathSegments))
            {
                Logging.LogInformation("GetListRelativeSavePathSegments returned false. No values will be applied.");
                return;
            }
            
            // Loops over each name instead of join with delimiter because a file could live in a folder with value separators.
            for (var i = 0; i < count; i++)
            {
                var (fieldName, fieldFormat) = GetFieldNameAndFormat(contentTypeMap.FieldInternalNames[i]);
                // A field the list does not have is skipped, and the map's other fields are still
                // processed.
                if (!TryGetListField(list.Fields, fieldName, out var field))
                {
                    Logging.LogInformation("Could not retrieve matching miveRenField from List. Metadata values will not be set.");
                    continue;
                }

                var index = count > 1 ? i : savePathSegments.Length - 1;
                var pathToMatch = savePathSegments.Take(index + 1).ToList();

                var mapValue = GetResultingMapValue(containerData, contentTypeMap, pathToMatch, list, field, fieldFormat);
                // An empty result leaves the field as it was.
                if (string.IsNullOrEmpty(mapValue)) continue;

                Logging.LogInformation("Setting values for Field \"" + field.InternalName + "\".");
                SetValues(field.InternalName, mapValue, contentTypeMap.ContentTypeName, prompter);
            }
        }

        // Tries the full path first. If that yields nothing, fallback is enabled, and the field
        // type allows it, the last segment is dropped repeatedly, down to a single segment.
        // Example: with ["North","Sales","Q1"] and no choice named "Q1", it tries
        // ["North","Sales"] and then ["North"], and the first non-empty result wins.
        private static string GetResultingMapValue(ContainerData containerData, ContentTypeMap contentTypeMap, IReadOnlyCollection<string> pathToMatch, ISPList list, ISPField field, string fieldFormat)
        {
            var converted = GetConvertedFolderNameValue(field, list.ParentWebURL, containerData.ListItemAllFields.ParentList.ParentWeb.Id, pathToMatch, fieldFormat, contentTypeMap.IgnoreCase);

            // Converted Null or Empty String will fall through to an attempt to bubble. If Disabled return null.
            if (!string.IsNullOrEmpty(converted)) return converted;

            Logging.LogInformation($"Converted Value returned an empty string. {nameof(contentTypeMap.EnableFallbackPathValue)}={contentTypeMap.EnableFallbackPathValue}.");
            
            // Not Bubblormable. We're done.
            if (!contentTypeMap.EnableFallbackPathValue || !FieldSupportsBubbleFeature(field.Type))
            {
                Logging.LogInformation($"Field type \"{field.Type}\" may not be supported. Metadata values will not be set.");
                return string.Empty;
            }

            // Bubble it up.
            for (var i = pathToMatch.Count - 1; string.IsNullOrEmpty(converted) && i >= 1; i--)
            {
                var path = pathToMatch.Take(i).ToList();
                converted = GetConvertedFolderNameValue(field, list.ParentWebURL, containerData.ListItemAllFields.ParentList.ParentWeb.Id, path, fieldFormat, contentTypeMap.IgnoreCase);
            }

            if (string.IsNullOrEmpty(converted))
            {
                Logging.LogInformation("Cannot set empty string converted Value.");
                return string.Empty;
            }

            return converted;
        }

        // Splits at the first "=" and joins the rest back, so a format may itself contain "=".
        // Example: "Flag=Y,Ja" gives ("Flag","Y,Ja"), and "Note" gives ("Note",""). A blank name
        // before "=" gives two empty strings, which TryGetListField then rejects.
        private static (string, string) GetFieldNameAndFormat(string codedFieldNameAndFormat)
        {
            var splitFieldInternalName = codedFieldNameAndFormat.Split(new[] { "=" }, StringSplitOptions.None);
            if (splitFieldInternalName.Length <= 1)
            {
                return (codedFieldNameAndFormat, string.Empty);
            }

            codedFieldNameAndFormat = splitFieldInternalName[0];

            if (string.IsNullOrWhiteSpace(codedFieldNameAndFormat))
            {
                return (string.Empty, string.Empty);
            }

            var format = string.Join("=", splitFieldInternalName, 1, splitFieldInternalName.Length - 1);

            return (codedFieldNameAndFormat, format);
        }

        // Returns the first field whose InternalName equals fieldName exactly, with case counting.
        // Null entries and blank internal names are passed over.
        private static bool TryGetListField(IEnumerable fields, string fieldName, out ISPField field)
        {
            if (string.IsNullOrEmpty(fieldName))
            {
                field = null;
                return false;
            }

            foreach (ISPField x in fields)
            {
                if (string.IsNullOrWhiteSpace(x?.InternalName)) continue;

                if (!x.InternalName.Equals(fieldName)) continue;

                field = x;
                return field != null;
            }

            field = null;
            return false;
        }

        // A count of 0 skips the check against the map's field count.
        private static bool GetListRelativeSavePathSegments(ContainerData containerData, out string[] segments)
        {
            return GetListRelativeSavePathSegments(containerData, 0, out segments);
        }

        // Strips the library root folder URL from the destination and splits the rest on "/".
        // Example: root "/sites/a/Docs" and destination "/sites/a/Docs/North/Sales" give
        // ["North","Sales"]. The root and the library itself are rejected by comparing lengths
        // only. The destination is assumed to start with the root folder URL.
        private static bool GetListRelativeSavePathSegments(ContainerData containerData, int mapSegmentCount, out string[] segments)
        {
            segments = new string[0];

            var listServerRelativeUrlTrimmed = containerData.ListItemAllFields.ParentList.RootFolder.ServerRelativeUrl.Trim('/');
            var destinationUrlTrimmed = containerData.ServerRelativeUrl.Trim('/');

            if (listServerRelativeUrlTrimmed.Length > destinationUrlTrimmed.Length)
            {
                Logging.LogWarning("List ServerRelativeUrl is larger than the save location. Cannot continue.");
                return false;
            }

            // We are saving to the List Root folder.
            if (destinationUrlTrimmed.Length == listServerRelativeUrlTrimmed.Length)
            {
                Logging.LogInformation("Item saved to List Root. Cannot apply folder name to metadata Fields");
                return false;
            }

            // Remove Library portion of url and the surrounding '/'.
            var folder = destinationUrlTrimmed.Substring(listServerRelativeUrlTrimmed.Length).Trim('/');
            segments = folder.Split('/');

            if (mapSegmentCount <= 0) return true;
            if (mapSegmentCount > segments.Length)
            {
                Logging.LogError("Invalid savePathSegment Length");
                return false;
            }

            return true;
        }

        // Converts the last segment according to the field type, except for managed metadata,
        // which receives the whole path for multi-level matching. Unknown types return an empty
        // string, which callers treat as no value.
        private static string GetConvertedFolderNameValue(ISPField field, string webUrl, string webId, IReadOnlyCollection<string> pathToMatch, string format, bool ignoreCase)
        {
            var forMatching = pathToMatch.LastOrDefault();
            if(string.IsNullOrEmpty(forMatching))
            {
                return string.Empty;
            }

            switch (field.Type.ToUpperInvariant())
            {
                case "CHOICE":
                case "MULTICHOICE":
                    return GetMatchingChoice(forMatching, field, ignoreCase);
                case "LOOKUP":
                case "LOOKUPMULTI":
                    return GetMatchingLookup(webId, field, webUrl, forMatching, ignoreCase);
                case "TEXT":
                case "NOTE":
                    return forMatching;
                case "NUMBER":
                    return GetNumberValue(forMatching);
                case "TAXONOMYFIELDTYPE":
                case "TAXONOMYFIELDTYPEMULTI":
                    return GetMatchingManagedMetadata(pathToMatch, format, field, webUrl, ignoreCase);
                case "DATETIME":
                    return ConvertFolderNameToIsoFormattedDateTime(format, forMatching);
                case "BOOLEAN":
                    return ConvertFolderNameToBool(format, forMatching);
                default:
                    return string.Empty;
            }
        }

        // Fallback is allowed only for choice, lookup and managed metadata fields, whose values
        // must match existing entries. Text, number, date and boolean fields never fall back. A
        // null type returns false.
        private static bool FieldSupportsBubbleFeature(string fieldType)
        {
            switch (fieldType?.ToUpperInvariant())
            {
                case "CHOICE":
                case "MULTICHOICE":
                case "LOOKUP":
                case "LOOKUPMULTI":
                case "TAXONOMYFIELDTYPE":
                case "TAXONOMYFIELDTYPEMULTI":
                    return true;
                default:
                    return false;
            }
        }

        // The folder name must parse exactly against the format, using invariant culture. The
        // result is written in round-trip "O" form. Without a format, it returns nothing.
        private static string ConvertFolderNameToIsoFormattedDateTime(string format, string folderName)
        {
            if (string.IsNullOrEmpty(format))
            {
                // Cannot do any work without a format.
                return string.Empty;
            }

            return DateTime.TryParseExact(folderName, format, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var date)
                ? date.ToString("O")
                : string.Empty;
        }

        // Compares the folder name, ignoring case, with the format's comma-separated list, or with
        // Yes/True/1 when no format is given. Entries are not trimmed, so in "Y, Ja" the second
        // entry is " Ja". Any non-empty name that does not match gives "False" instead of no
        // value.
        private static string ConvertFolderNameToBool(string format, string folderName)
        {
            if (string.IsNullOrEmpty(folderName))
            {
                return string.Empty;
            }
            var mapValues = string.IsNullOrEmpty(format) ? new[] {"Yes", "True", "1"} : format.Split(new[] {","}, StringSplitOptions.None);
            return mapValues.Any(y => y.Equals(folderName, StringComparison.OrdinalIgnoreCase)) ? "True" : "False";
        }

        // Looks the value up in the CHOICES element of the field's schema XML and returns the
        // stored choice text. Example: the choice "Sales" with folder "sales" and ignoreCase
        // returns "Sales", keeping the schema's casing.
        private static string GetMatchingChoice(string value, ISPField field, bool ignoreCase)
        {
            var mapFieldSchemaDoc = GetListFieldSchemaForMap(field);
            if(mapFieldSchemaDoc == null || mapFieldSchemaDoc.Root == null)
            {
                return string.Empty;
            }

            var fieldChoicesElement = GetXElementByLocalName(mapFieldSchemaDoc.Root, "CHOICES");
            if (fieldChoicesElement == null)
            {
                return string.Empty;
            }
            
            var compareType = StringComparison.Ordinal;
            if (ignoreCase)
            {
                compareType = StringComparison.OrdinalIgnoreCase;
            }

            var result = fieldChoicesElement.Elements().FirstOrDefault(c => c.Value.Equals(value, compareType));
            if (result != null)
            {
                return result.Value;
            }

            return string.Empty;
        }

        // Searches direct children only and matches on local name, so XML namespaces do not stop a
        // match.
        private static XElement GetXElementByLocalName(XElement el, string localName)
        {
            return el.Elements().FirstOrDefault(element => element.Name.LocalName == localName);
        }

        // Returns null when the field has no schema XML. XDocument.Parse throws on malformed XML,
        // and OnInitialized catches that.
        private static XDocument GetListFieldSchemaForMap(ISPField field)
        {
            string fieldSchemaXml;

            if (!string.IsNullOrEmpty(field.Xml))
            {
                fieldSchemaXml = field.Xml;
            }
            else
            {
                return null;
            }

            return XDocument.Parse(fieldSchemaXml);
        }

        // Queries the lookup's target list for items whose ShowField equals the folder name and
        // returns "Id;#Value" for the first exact match. The schema attributes come from
        // GetLookupInfoField. The web endpoint is used unless the schema names a different web ID,
        // and then the site's root web is queried.
        private static string GetMatchingLookup(string parentWebId, ISPField field, string webUrl, string nameToMatch, bool ignoreCase)
        {
            var lookupInfo = GetLookupInfoField(field);
            if (lookupInfo == null)
            {
                Logging.LogWarning("Could not fileLookupInfo for Field " + field?.Name);
                return string.Empty;
            }

            if (lookupInfo.FieldSchema?.Root == null)
            {
                Logging.LogWarning("Could not retrieve FieldSchema from Info");
                return string.Empty;
            }

            var apiUrl = webUrl + $"/_api/";
            if (string.IsNullOrEmpty(lookupInfo.WebId))
            {
                //Local List
                apiUrl += "web/";
            }
            else if (lookupInfo.WebId != parentWebId)
            {
                //List is on another site
                apiUrl += "site/RootWeb/";
            }
            else
            {
                //List is a Document Library on the RootWeb
                apiUrl += "web/";
            }

            var query = $"{lookupInfo.ShowField} eq '{DMFUrlUtility.EscapeAndEncodeUrlComponent(nameToMatch)}'";
            var select = $"Id,{lookupInfo.ShowField}";
            apiUrl += $"lists('{lookupInfo.ListId}')/items?$filter={query}&$select={select}";

            var queryResult = RequestHelper.Get<string>(webUrl, apiUrl);
            if (string.IsNullOrEmpty(queryResult))
            {
                return string.Empty;
            }

            // Normalizes " :" to ":" so the quoted name followed by a colon can be found. The show
            // field's key is renamed so any list deserializes into the same fixed property read
            // below.
            queryResult = queryResult.Replace(" :", ":").Replace($"\"{lookupInfo.ShowField}\":", $"\"{LookupData.FakeFieldName}\":");

            var lookupValues = JsonSerializer.DeserializeJson<LookupQueryResponse>(queryResult);
            if (lookupValues == null)
            {
                return string.Empty;
            }


            var comparisonType = (ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal);
            // Matches are compared here using the caller's case rule, and the first equal value
            // wins. Items whose show field is empty are skipped.
            foreach (var data in lookupValues.d.results)
            {
                var foundValue = data.FakeFieldName_0131608b_0264_45e8_876d_152ee28cc26d;
                if (string.IsNullOrEmpty(foundValue)) continue;
                
                if (foundValue.Equals(nameToMatch, comparisonType))
                {
                    return $"{data.Id};#{foundValue}";
                }
            }
            
            return string.Empty;
        }
        
        // Reads List, ShowField and the optional WebId from the schema root and strips braces from
        // the IDs. It returns null when List or ShowField is missing, or when there is no schema.
        private static LookupInfo GetLookupInfoField(ISPField field)
        {
            var lookupInfo = new LookupInfo();

            var mapFieldSchemaDoc = GetListFieldSchemaForMap(field);
            if (mapFieldSchemaDoc == null || mapFieldSchemaDoc.Root == null)
            {
                return null;
            }

            var listAttribute = mapFieldSchemaDoc.Root.Attribute("List");
            if (listAttribute == null)
            {
                return null;
            }

            lookupInfo.ListId = listAttribute.Value.TrimStart('{').TrimEnd('}');

            var showFieldAttribute = mapFieldSchemaDoc.Root.Attribute("ShowField");
            if (showFieldAttribute == null)
            {
                return null;
            }

            lookupInfo.ShowField = showFieldAttribute.Value;

            var webIdAttribute = mapFieldSchemaDoc.Root.Attribute("WebId");
            if (webIdAttribute != null)
            {
                lookupInfo.WebId = webIdAttribute.Value.TrimStart('{').TrimEnd('}');
            }

            lookupInfo.FieldSchema = mapFieldSchemaDoc;

            return lookupInfo;
        }

        // Values read from a lookup field's schema to build the list query in GetMatchingLookup.
        private sealed class LookupInfo
        {
            public XDocument FieldSchema { get; set; }
            public string WebId { get; set; }
            public string ListId { get; set; }
            public string ShowField { get; set; }
        }

        // Accepts only text that parses as an int and returns it unchanged. For example, "3.5" and
        // an empty name give no value.
        private static string GetNumberValue(string value)
        {
            return int.TryParse(value, out _) ? value : string.Empty;
        }

        // Reads TermSetId from the schema's custom properties and works out how many trailing
        // segments must match. It then fetches candidate terms by the last segment and returns the
        // first term that GetMatchingTermValue accepts.
        private static string GetMatchingManagedMetadata(IReadOnlyCollection<string> pathToMatch, string format, ISPField field, string webUrl, bool ignoreCase)
        {
            Logging.LogInformation("Searching for matching Managed Metadata " +
                                                     "pathToMatch:" + string.Join("/", pathToMatch) +
                                                     " Field Name:" + field.Name);

            var fieldSchemaDoc = GetListFieldSchemaForMap(field);
            if (fieldSchemaDoc == null || fieldSchemaDoc.Root == null)
            {
                Logging.LogWarning("Could not retrieve FieldSchema");
                return string.Empty;
            }
            
            var termSetId = GetTermPropertyFromSchema(fieldSchemaDoc.Root, "TermSetId");
            if (termSetId == null)
            {
                Logging.LogWarning("Could not retrieve TermSetId");
                return string.Empty;
            }
            
            var pathSegmentMatchCount = GetPathSegmentMatchCount(format, pathToMatch.Count);

            var pathCount = pathToMatch.Count;
            Logging.LogInformation($"pathSegmentMatchCount:{pathSegmentMatchCount} pathToMatchCount:{pathCount}");
            // A multi-level match needs at least as many path segments as levels to compare.
            // Otherwise there is nothing to look up.
            if (pathSegmentMatchCount > 1 && pathCount < pathSegmentMatchCount)
            {
                return string.Empty;
            }

            var compareType = ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
            
            var nameToLookup = pathToMatch.Last();
            TermCollection terms = GetTermCollectionFromClientContext(nameToLookup, termSetId, webUrl, field.LCID);
            if (terms == null)
            {
                Logging.LogInformation("Could not retrieve TermCollection.");
                return string.Empty;
            }
            
            foreach (var term in terms)
            {
                var result = GetMatchingTermValue(term, pathToMatch, pathSegmentMatchCount, compareType);
                if (string.IsNullOrEmpty(result))
                {
                    continue;
                }
                
                return result;
            }

            Logging.LogInformation("No matching Term values");
            return string.Empty;
        }

        // Reads the required number of trailing segments from a format such as "NodesToMatch:2".
        // "*" means every segment of the path. An empty, non-numeric or value of 1 or less gives
        // 1. Example: "NodesToMatch:*" with 3 segments gives 3.
        private static int GetPathSegmentMatchCount(string format, int pathCount)
        {
            if (string.IsNullOrEmpty(format))
            {
                return 1;
            }

            format = format.Replace("NodesToMatch:", string.Empty);

            if (format.Equals("*", StringComparison.OrdinalIgnoreCase))
            {
                // Wildcard (*) means match all path segments.
                return pathCount;
            }

            if (string.IsNullOrWhiteSpace(format) || !int.TryParse(format, NumberStyles.Integer, CultureInfo.InvariantCulture, out var count) || count <= 1)
            {
                return 1;
            }

            return count;
        }

        // A label must equal the last segment. For multi-level matching, the term's ";"-separated
        // PathOfTerm must also end with the last N segments joined by ";". Example: the path
        // ["North","Sales","Q1"] with N=2 gives "Sales;Q1", which matches a term path of
        // "Corp;Sales;Q1". The result has the form "-1;#Label|TermId".
        private static string GetMatchingTermValue(Term term, IReadOnlyCollection<string> pathToMatch, int pathSegmentMatchCount, StringComparison compareType)
        {
            if (term?.Labels == null)
            {
                return string.Empty;
            }

            var nameToMatch = pathToMatch.Last();
            var label = term.Labels.FirstOrDefault(l => l != null && nameToMatch.Equals(l.Value, compareType));
            if(label == null)
            {
                return string.Empty;
            }

            // Single Path Segment Match
            if (pathSegmentMatchCount <= 1)
            {
                return $"-1;#{label.Value}|{term.Id}";
            }
            
            var termPathOfTerm = term.PathOfTerm;
            var termNameCount = termPathOfTerm.Split(new[] { ";" }, StringSplitOptions.None).Length;

            if (termNameCount < pathSegmentMatchCount)
            {
                // More nodes to match than the term path holds.
                return string.Empty;
            }
            
            // Do the matching.
            var arrayCount = pathToMatch.Count;
            var firstSegmentIndex = arrayCount - pathSegmentMatchCount;

            // Guards against asking for more segments than the path holds.
            if (firstSegmentIndex < 0) return string.Empty;

            var path = string.Join(";", pathToMatch.ToArray(), firstSegmentIndex, arrayCount - firstSegmentIndex);
            if (!termPathOfTerm.EndsWith(path, compareType)) return string.Empty;

            return $"-1;#{label.Value}|{term.Id}";
        }

        // Walks Customization, then ArrayOfProperty, then its Property elements, and returns the
        // first non-empty Value whose Name equals propertyName exactly. It returns null when any
        // step is missing.
        private static string GetTermPropertyFromSchema(XElement listRootElement, string propertyName)
        {
            var customElement = GetXElementByLocalName(listRootElement, "Customization");
            if (customElement == null)
            {
                return null;
            }

            var properties = GetXElementByLocalName(customElement, "ArrayOfProperty");
            if (properties == null)
            {
                return null;
            }

            var listProperties = properties.Elements().Where(element => element.Name.LocalName == "Property").ToList();
            if (!listProperties.Any())
            {
                return null;
            }

            foreach (var childElement in listProperties)
            {
                var nameElement = GetXElementByLocalName(childElement, "Name");
                if (nameElement == null)
                {
                    continue;
                }

                var name = nameElement.Value;
                if (string.IsNullOrEmpty(name)) 
                {
                    continue;
                }

                if (name != propertyName) continue;
                
                var valueElement = GetXElementByLocalName(childElement, "Value");
                if (valueElement == null)
                {
                    continue;
                }

                var value = valueElement.Value;
                if (!string.IsNullOrEmpty(value))
                {
                    return value;
                }
            }

            return null;
        }

        // Writes the value to every pending item under the "ows_"-prefixed name, so "Region"
        // becomes "ows_Region" while "ows_Region" stays as it is. It also sets DisplayValue on the
        // field with the same unprefixed name in the discovered metadata for the map's content
        // type.
        private static void SetValues(string fieldName, string value, string contentTypeName, IMetadataPrompter prompter)
        {
            var updatedFieldName = fieldName.StartsWith("ows_", StringComparison.OrdinalIgnoreCase) ? fieldName : "ows_" + fieldName;

            // Update Existing
            if (prompter.PendingItems != null)
            {
                foreach (var upload in prompter.PendingItems)
                {
                    if (upload?.Values == null)
                    {
                        continue;
                    }

                    upload.Values[updatedFieldName] = value;
                }
            }

            // Find and update the correct content type
            var contentTypeMetadata = prompter.PropertyDiscovery.Metadata.FirstOrDefault(x => x.ContentType.Name == contentTypeName);
            if (contentTypeMetadata == null) return;

            // Matched on Field.Name against the internal name passed in by ApplyFieldMapValues. If
            // nothing matches, only the pending items are updated.
            var field = contentTypeMetadata.FieldValues.FirstOrDefault(x => x.Field.Name == fieldName);
            if (field == null) return;

            field.DisplayValue = value;
        }
    }
}
