/*
 * Turns OneDrive "shared with me" drive items into tree and list view models, works out the
 * distinct values a list column can be filtered on, and wraps lite list, folder and taxonomy
 * lookups. For filter choices, GetFilterChoicesAsync classifies the field with GetChoiceType and
 * builds a CAML view grouped on that field alone. It may also build a second view narrowed by the
 * other column filters, runs both through LiteServerUtils.GetListData in parallel, and flags each
 * value from the wide query by whether the narrowed query also returned it. Values are gathered in
 * a SortedDictionary keyed by filter value, so they come back deduplicated and ordered by the
 * default string comparer. The taxonomy methods call SharePoint JSON endpoints or the client
 * object model, log failures with a request id, and return null, empty or fallback results instead
 * of throwing.
 */
using miveRenFolder = RallaVik.DMF.SharePointArtifacts.miveRenFolder;
using TaxonomyTerm = RallaVik.DMF.ServiceTypes.Rest.TaxonomyTerm;
using Hangfire;
using log4net;
using RallaVik.DMF;
using RallaVik.DMF.Cache;
using RallaVik.DMF.LocalService;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.OneDrive;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.Core;
using Microsoft.SharePoint.Client.Taxonomy;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using ListItem = RallaVik.DMF.ServiceTypes.Rest.ListItem;
using TaxonomyField = RallaVik.DMF.ServiceTypes.Rest.TaxonomyField;

namespace RallaVik.DMF.LocalService.Service
{
	public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
	{
		#region Shared With Me File Folder Methods

		/// <summary>
		/// Null or empty SharePoint id strings become Guid.Empty, while a non-empty id that is not
		/// a valid GUID makes new Guid throw. Permissions are zeroed and Children is 0, so the node
		/// starts with no known rights or child count.
		/// </summary>
		private static void CreateAndAddFolder(List<TreeItemVM> sharedWithMeItems, DriveItem driveItem)
		{
			RemoteItem remoteItem = driveItem.remoteItem;
			string fullPathString = remoteItem.webDavUrl;
			// A drive item that carries a file facet is treated as a document set; this flag also
			// chooses DocumentSetVM over FolderVM below.
			bool isDocSet = driveItem.file != null;

			miveRenFolder miveRenFolder = new miveRenFolder
			{
				Description = driveItem.name,
				DefaultView = String.Empty,
				DisplayText = driveItem.name,
				EffectiveBasePermissionsRaw = 0UL,
				EffectiveBasePermissions = (SPBasePermissions)0L,
				FullPathString = Uri.UnescapeDataString(fullPathString),
				ID = !String.IsNullOrEmpty(remoteItem.sharepointIds.listItemUniqueId)
					? new Guid(remoteItem.sharepointIds.listItemUniqueId)
					: Guid.Empty,
				ItemId = remoteItem.sharepointIds.listItemId,
				Children = 0,
				HasDocumentSetContentType = false,
				ISDocSet = isDocSet,
				ListID = !String.IsNullOrEmpty(remoteItem.sharepointIds.listId)
					? new Guid(remoteItem.sharepointIds.listId)
					: Guid.Empty,
				ListName = String.Empty,
				SiteID = !String.IsNullOrEmpty(remoteItem.sharepointIds.siteId)
					? new Guid(remoteItem.sharepointIds.siteId)
					: Guid.Empty,
				WebID = !String.IsNullOrEmpty(remoteItem.sharepointIds.webId)
					? new Guid(remoteItem.sharepointIds.webId)
					: Guid.Empty
			};

			// Both view models wrap the same folder record; only the node type differs.
			TreeItemVM treeItem = !isDocSet ? new FolderVM(miveRenFolder) : new DocumentSetVM(miveRenFolder);

			sharedWithMeItems.Add(treeItem);
		}

		/// <summary>
		/// The shared and lastModifiedBy chains use null-conditional access, so missing facets give
		/// null names, but remoteItem and sharepointIds are read directly. WebAppURL comes from the
		/// server argument, not from the drive item.
		/// </summary>
		private static void CreateAndAddSharedListItem(Server server, DriveItem driveItem, SharedFilesVM sharedWithMeFiles)
		{
			RemoteItem remoteItem = driveItem.remoteItem;

			SharedListItem fli = new SharedListItem
			{
				FullFilePath = remoteItem.webDavUrl,
				ListID = remoteItem.sharepointIds.listId,
				UniqueID = remoteItem.sharepointIds.listItemUniqueId,
				SitePath = remoteItem.sharepointIds.siteUrl,
				WebAppURL = server.path.OriginalString,
				FileName = driveItem.name,
				LastModifiedTime = driveItem.lastModifiedDateTime,
				SharedBy = remoteItem.shared?.sharedBy?.user?.displayName,
				LastModifiedBy = driveItem.lastModifiedBy?.user?.displayName,
				LastModifiedDateTime = driveItem.lastModifiedDateTime,
				DateShared = remoteItem.shared?.sharedDateTime,
				ItemID = remoteItem.id,
				IsDocument = true
			};
			// Runs only after every property above is set, so whatever it derives sees the final
			// values.
			fli.PopulateFields();

			sharedWithMeFiles.SharedFiles.Add(fli);
		}

		#endregion Shared With Me File Folder Methods

		#region Filter Choices

		private static string GetServerRelativeUrlFromFullFolderUrl(string fullUrl)
		{
			var slashes = fullUrl.Select((x, y) => new { Letter = x, Index = y }).Where(letter => letter.Letter == '/').ToList();

			return fullUrl.Substring(slashes[2].Index);
		}

		/// <summary>
		/// Every failure path returns an empty list rather than throwing. A null field makes
		/// GetChoiceType throw, and the outer catch turns that into an empty list too.
		/// </summary>
		public async Task<List<FilterChoiceResult>> GetFilterChoicesAsync(miveRenField field, IList<miveRenField> fields, SPListFilter filter, ViewScope viewScope)
		{
			Guid requestId = Guid.NewGuid();
			try
			{
				// A null filter returns before any request is sent.
				if (filter == null) return new List<FilterChoiceResult>();
				FilterChoiceType choiceType = GetChoiceType(field);
				if (!choiceType.IsValid)
				{
					DMFUtilities.Trace.WriteInformation($"Field of Type:{field?.Type} is not supported");
					return new List<FilterChoiceResult>();
				}
				// The trailing slash is trimmed so later code can append paths to webUrl without
				// doubling it.
				string webUrl = filter.WebUrl.TrimEnd('/');
				string listServerRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(filter.ListUrl);
				string folderServerRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(filter.LocationUriString);
				// Faster  than building a query
				folderServerRelativeUrl = string.IsNullOrWhiteSpace(folderServerRelativeUrl) ? listServerRelativeUrl : folderServerRelativeUrl;

				string viewXml = BuildFilterChoicesViewXml(field, viewScope);

				// Null when there is nothing to narrow by. This call also rewrites
				// filter.ColumnFilters on the caller's object.
				string filteredViewXml = BuildFilteredFilterChoicesViewXml(viewXml, field, fields, filter);

				// ReSharper disable once AccessToModifiedClosure
				var allChoicesTask = Task.Run(() => GetListDataFilterChoices(webUrl, listServerRelativeUrl, viewXml, folderServerRelativeUrl, field, choiceType, requestId));
				// ReSharper disable once AccessToModifiedClosure
				var filteredChoicesTask = filteredViewXml == null ? Task.FromResult<SortedDictionary<string, string>>(null)
					: Task.Run(() => GetListDataFilterChoices(webUrl, listServerRelativeUrl, filteredViewXml, folderServerRelativeUrl, field, choiceType, requestId));
				// The wide query and the optional narrowed query run at the same time; when there
				// is no narrowed view, the second task is an already-completed null result.
				SortedDictionary<string, string> filteredChoices = null;
				// A failed narrowed query only logs a warning, and filteredChoices stays null,
				// which marks every choice as present in the filtered results.
				try
				{
					var filteredChoiceValues = await filteredChoicesTask; // There is no way of knowing which ones are in the narrowing filter list and not in the wider total list without running another request with the filters but its not core functionality
					filteredChoices = filteredChoiceValues;
				}
				catch (Exception exception)
				{
					DMFUtilities.Trace.WriteWarning($"Could not get the filtered field filter choices. \tRequestId:{requestId} \tException Message:{exception.Message}");
				}
				// A failure of the wide query is not caught here and ends in the outer catch.
				// Example: wide {A, B, C} and narrowed {A} give A true and B, C false.
				return (await allChoicesTask).Select(kvp =>
					new FilterChoiceResult
					{
						Value = kvp.Key,
						DisplayValue = kvp.Value,
						IsInFilteredResults = filteredChoices?.ContainsKey(kvp.Key) ?? true
					}).ToList();

			}
			catch (Exception exception)
			{
				DMFUtilities.Trace.WriteError($"An Exception occured attempting to get the field filter choices. \tRequestId:{requestId} \tException Message:{exception.Message}");
				return new List<FilterChoiceResult>();
			}
		}

		/// <summary>
		/// The default value has every flag false, which GetFilterChoicesAsync treats as an
		/// unsupported field type.
		/// </summary>
		private struct FilterChoiceType
		{
			public bool IsValid { get; set; }

			public bool IsLookup { get; set; }

			public bool IsDateTime { get; set; }

			public bool IsMultiChoice { get; set; }
		}

		/// <summary>
		/// Each call fills its own new dictionary, so the two parallel queries share no collection.
		/// Every returned row is folded in through AddListItemFilterChoices.
		/// </summary>
		private static SortedDictionary<string, string> GetListDataFilterChoices(string webUrl, string listServerRelativeUrl, string viewXml,
			string folderServerRelativeUrl, miveRenField field, FilterChoiceType choiceType, Guid requestId)
		{
			SortedDictionary<string, string> choices = new SortedDictionary<string, string>();
			var listItems = LiteServerUtils.GetListData(webUrl, listServerRelativeUrl, viewXml,
				folderServerRelativeUrl, String.Empty, requestId).ListData;
			foreach (ListItem listItem in listItems.Row)
			{
				AddListItemFilterChoices(listItem, field, choiceType, choices);
			}

			return choices;
		}

		/// <summary>
		/// The view asks only for the target field and groups collapsed on it, ordered by ID. The
		/// scope string comes from ViewQueryHelper.
		/// </summary>
		private static string BuildFilterChoicesViewXml(miveRenField field, ViewScope viewScope)
		{
			string scopeString = ViewQueryHelper.GetViewScopeAsString(viewScope);
			return $"<View Scope=\"{scopeString}\"" +
			       $"><ViewFields><FieldRef Name=\"{field.InternalName}\" /></ViewFields>" +
			       $"<Query><GroupBy Collapse=\"TRUE\" GroupLimit=\"0\">" +
			       $"<FieldRef Name=\"{field.InternalName}\" /></GroupBy><OrderBy><FieldRef Name=\"ID\" /></OrderBy></Query></View>";
		}

		/// <summary>
		/// Returns null when no fields are given, when the parsed view has no Query element, or
		/// when the helper adds no narrowing filter; null tells the caller to skip the second
		/// query.
		/// </summary>
		private static string BuildFilteredFilterChoicesViewXml(string viewXml, miveRenField field, IList<miveRenField> fields, SPListFilter filter)
		{
			if (fields == null || fields.Count == 0)
			{
				return null;
			}

			// Drops any filter on the target field itself, matched ordinally by internal or
			// display name. The narrowed result then reflects only the other columns' filters, so
			// the column being filtered still lists all of its values.
			filter.ColumnFilters = filter.ColumnFilters
				.Where(f => !string.Equals(f.FieldName, field.InternalName, StringComparison.Ordinal) && !string.Equals(f.FieldName, field.DisplayName, StringComparison.Ordinal))
				.ToList();

			XDocument viewXDocument = XDocument.Parse(viewXml);
			XElement queryElement = viewXDocument.Descendants("Query").FirstOrDefault();
			if (queryElement == null)
			{
				return null;
			}

			bool addedNarrowingFilters = ViewQueryHelper.TryAddNarrowingFiltersToQuery(filter, fields, queryElement);
			return addedNarrowingFilters
				? viewXDocument.ToString(SaveOptions.DisableFormatting)
				: null;
		}

		/// <summary>
		/// Multi-choice values are added one by one, and an item with an empty collection adds the
		/// empty choice. If the collection cannot be read, the item falls through to the group
		/// header path below.
		/// </summary>
		private static void AddListItemFilterChoices(ListItem listItem, miveRenField field, FilterChoiceType choiceType, IDictionary<string, string> choices)
		{
			if (choiceType.IsMultiChoice && listItem.TryGetCollectionValues<string>(field.InternalName, out IList<string> fieldValues))
			{
				foreach (string fieldValue in fieldValues)
				{
					AddFilterChoiceToChoices(fieldValue, choices);
				}
				if (fieldValues.Count == 0)
				{
					AddEmptyFilterChoice(choices);
				}
				return;
			}

			// A blank header value maps to the empty choice, so items without a value show up as
			// one blank entry.
			GroupByServiceUtils.GroupByHeaderValues groupByHeaderValues = GroupByServiceUtils.GetFormattedHeaderValues(listItem, field);
			if (String.IsNullOrEmpty(groupByHeaderValues.Value))
			{
				AddEmptyFilterChoice(choices);
				return;
			}
			// Lookup choices are keyed by the raw header value and other types by the matched
			// display text. In both cases the display text is what the user sees.
			string groupHeaderDisplayName = GroupByItem.GetMatchValue(field, field.LCID, groupByHeaderValues.Value);
			// Date fields skip this step and are keyed only by their ISO string below. For other
			// types, the date step adds nothing unless the header value parses as an eight-digit
			// yyyyMMdd string.
			if (!choiceType.IsDateTime)
			{
				AddFilterChoiceToChoices(choiceType.IsLookup ? groupByHeaderValues.Value : groupHeaderDisplayName, groupHeaderDisplayName, choices);
			}
			AddDateTimeFilterChoice(groupByHeaderValues.Value, groupHeaderDisplayName, choices);
		}

		/// <summary>
		/// The ContainsKey guard lets many empty rows call this without Add throwing on a duplicate
		/// key.
		/// </summary>
		private static void AddEmptyFilterChoice(IDictionary<string, string> choices)
		{
			if (choices.ContainsKey(string.Empty)) return;
			choices.Add(string.Empty, string.Empty);
		}

		/// <summary>
		/// Only exact yyyyMMdd text, allowing surrounding white space, is accepted. The parsed
		/// value is re-keyed as a round-trip ISO 8601 string, and any other header text is ignored.
		/// </summary>
		private static void AddDateTimeFilterChoice(string headerValue,
			string displayValue, IDictionary<string, string> choices)
		{
			bool parsed = DateTime.TryParseExact(headerValue, "yyyyMMdd",
				CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces,
				out DateTime groupValue);

			if (!parsed)
			{
				return;
			}
			string groupString = RallaVik.SharePoint.Types.Utilities.DateTimeUtility.ToRoundtripISO8601String(groupValue);
			if (!choices.ContainsKey(groupString))
			{
				choices.Add(groupString, displayValue);
			}
		}

		/// <summary>
		/// Type names are matched by exact case-sensitive string. Computed fields are supported
		/// only when the internal name is ContentType, and any unmatched type returns the all-false
		/// default.
		/// </summary>
		private static FilterChoiceType GetChoiceType(miveRenField field)
		{
			switch (field.Type)
			{
				case "Lookup":
					return new FilterChoiceType { IsLookup = true, IsValid = true };
				case "Computed":
					if (!field.InternalName.Equals("ContentType", StringComparison.Ordinal))
					{
						// Leaving the switch reaches the default return, so other computed fields
						// are marked unsupported.
						break;
					}
					return new FilterChoiceType { IsValid = true };
				case "Choice":
				case "Boolean":
				case "ModStat":
				case "TaxonomyFieldType":
				case "User":
				case "Text":
				case "UserMulti":
				case "TaxonomyFieldTypeMulti":
				case "LookupMulti":
				case "Calculated":
					return new FilterChoiceType { IsValid = true };
				case "DateTime":
					return new FilterChoiceType { IsDateTime = true, IsValid = true };
				case "MultiChoice":
					return new FilterChoiceType { IsMultiChoice = true, IsValid = true };
			}
			return new FilterChoiceType();
		}

		/// <summary>
		/// A single-value choice is used as both its key and its display text.
		/// </summary>
		private static void AddFilterChoiceToChoices(string choice, IDictionary<string, string> choices)
		{
			AddFilterChoiceToChoices(choice, choice, choices);
		}

		private static void AddFilterChoiceToChoices(string filterValue, string displayValue, IDictionary<string, string> choices)
		{
			// Blank values are dropped here, so only AddEmptyFilterChoice can create the empty
			// key. "&amp;" is unescaped before the duplicate check so "A &amp; B" and "A & B"
			// collapse to one key.
			if (String.IsNullOrWhiteSpace(filterValue)) return;
			filterValue = filterValue.Replace("&amp;", "&");
			if (choices.ContainsKey(filterValue)) return;
			// The display text gets the same "&amp;" unescape, and a null display becomes an empty
			// string.
			choices.Add(filterValue, (displayValue ?? String.Empty).Replace("&amp;", "&"));
		}


		#endregion

		#region miveRenColumn Methods

		public miveRenWeb GetLiteWeb(string webUrl)
		{
			return LiteServerUtils.GetLiteWeb(webUrl);
		}

		/// <summary>
		/// Finds the Server by the URL's server part and takes the first "list" element anywhere in
		/// the details XML. If no such element exists, null is passed to miveRenLiteList.Create.
		/// </summary>
		public miveRenLiteList GetLiteListByPath(string listPath)
		{
			string webAppUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(listPath);
			Server server = DMFUtilities.ServerCollection.Current[webAppUrl];
			string webUrl = GetWebUrlFromUrl(listPath);
			XmlElement listElement = DMFService.Current.GetListDetailsFromURL(listPath, true).SelectSingleNode("//list") as XmlElement;
			return miveRenLiteList.Create(listElement, DMFUtilities.UrlUtility.CreateUri(listPath), webUrl, server);

		}

		/// <summary>
		/// Copies list-level description, default view and document set flag onto the fetched
		/// folder, and overwrites its path with the folderPath argument.
		/// </summary>
		public miveRenFolder GetLiteFolderFromLiteList(miveRenLiteList list, string folderPath)
		{
			miveRenFolder folder = LiteServerUtils.GetFolder(list.WebUrl, list.ID, folderPath);
			folder.Description = list.Description;
			folder.DefaultView = list.DefaultViewTitle;
			folder.FullPathString = folderPath;
			folder.HasDocumentSetContentType = list.HasDocumentSetContentType;

			return folder;
		}

		#endregion miveRenColumn Methods

		#region ITaxonomyService

		public ServerBuildType GetServerBuildType(string url)
		{
			return LocalServiceTray.GetServerBuildType(url);
		}
		
		/// <summary>
		/// $select limits the response to AnchorId, IsKeyword, SspId and TermSetId. Any exception
		/// is logged and returns null, so callers must handle a null field.
		/// </summary>
		public TaxonomyField GetTaxonomyField(string webUrl, Guid listId, Guid fieldId)
		{
			Guid requestId = Guid.NewGuid();

			try
			{
				webUrl = webUrl.TrimEnd('/');
				DMFUtilities.Trace.WriteInformation($"Attempting to retrieve AnchorId for Field {fieldId} and List {listId} at web {webUrl}. RequestId:{requestId}");
				return RequestHelper.GetJsonRequestData<TaxonomyField>(
					$"{webUrl}/_api/web/lists(guid'{listId}')/fields(guid'{fieldId}')?$select=AnchorId,IsKeyword,SspId,TermSetId",
					webUrl, false, requestId);
			}
			catch (Exception exception)
			{
				DMFUtilities.Trace.WriteError($"Exception occured attempting to retrieve AnchorId for Field {fieldId} and List {listId} at web {webUrl}. RequestId:{requestId}\n{exception}");
				return null;
			}
		}
		
		/// <summary>
		/// Returns the payload from the "d" wrapper. On failure it returns a new empty result, not
		/// null.
		/// </summary>
		public TaxonomySuggestionsResult GetTaxonomySuggestionsResult(string webUrl, string matchInfoJson)
		{
			Guid requestId = Guid.NewGuid();

			try
			{
				webUrl = webUrl.TrimEnd('/');
				DMFUtilities.Trace.WriteInformation($"Attempting to retrieve Taxonomy Suggestions at web {webUrl}. RequestId:{requestId} MatchInfo:{matchInfoJson}");
				return RequestHelper.GetJsonPostRequestData<RootObject<TaxonomySuggestionsResult>>(
					webUrl + "/_vti_bin/TaxonomyInternalService.json/GetSuggestions",
					webUrl, matchInfoJson, false, requestId).d;
			}
			catch (Exception exception)
			{
				DMFUtilities.Trace.WriteError($"Exception occured attempting to retrieve Taxonomy Suggestions at web {webUrl} MatchInfo:{matchInfoJson}. RequestId:{requestId}\n{exception}");
				return new TaxonomySuggestionsResult();
			}
		}
		
		/// <summary>
		/// The default language is moved to the front with no duplicate. Example: Languages {1031,
		/// 1033} with default 1033 gives {1033, 1031}. On any exception the fallback is 1033
		/// followed by the current culture's LCID.
		/// </summary>
		public IList<int> GetTaxonomyTermStoreStoreLanguages(string webUrl, Guid sspId)
		{
			try
			{
				using (var clientContext = new miveRenClientContext(webUrl, false))
				{
					TaxonomySession taxSession = TaxonomySession.GetTaxonomySession(clientContext);
					TermStore termStore = taxSession.TermStores.GetById(sspId);
					// Only Languages and DefaultLanguage are requested, and ExecuteQuery fetches
					// them in one round trip; the client object model requires that call before
					// those properties can be read.
					clientContext.Load(termStore, s => s.Languages, s => s.DefaultLanguage);
					clientContext.ExecuteQuery();

					List<int> languages = new List<int>();
					if (termStore.Languages.Any())
					{
						languages.AddRange(termStore.Languages);
					}

					if(languages.Contains(termStore.DefaultLanguage))
					{
						languages.Remove(termStore.DefaultLanguage);
					}

					languages.Insert(0, termStore.DefaultLanguage);

					return languages;
				}
			}
			catch (Exception exception)
			{
				DMFUtilities.Trace.WriteError($"Could not retrieve available TermStore languages using storeId:{sspId}.\n{exception}");
				return new List<int> {1033, CultureInfo.CurrentCulture.LCID};
			}
		}

		public Guid EnsureTaxonomyTerm(string label, string webUrl, Guid termSetId, Guid sspId, bool isKeyword)
		{
			return ListItemUpdater.EnsureTaxonomyTerm(label, webUrl, termSetId, sspId, isKeyword);
		}
		
		/// <summary>
		/// Tries PickTermSets first and returns its terms when there are any. Empty content with no
		/// error means nothing matched. A reported error retries through GetGroupTermSets, passing
		/// termSetId as the group id.
		/// </summary>
		public IList<TaxonomyTerm> GetTermSetInfo(string webUrl, Guid termSetId, Guid sspId, int lcid)
		{
			Guid requestId = Guid.NewGuid();

			try
			{
				webUrl = webUrl.TrimEnd('/');
				string serviceUrl = $"{webUrl}/_vti_bin/taxonomyinternalservice.json/PickTermSets";
				TaxonomyTermSetQueryInfo queryInfo = new TaxonomyTermSetQueryInfo
				{
					termsetGuids = termSetId,
					sspIds = sspId,
					lcid = lcid
				};

				TaxonomyTerms taxonomyTerms =
					RequestHelper.GetJsonPostRequestData<RootObject<TaxonomyTerms>>(serviceUrl, webUrl, queryInfo.ToString(), false, requestId)
					?.d;

				List<TaxonomyTerm> terms = taxonomyTerms?.Content ?? new List<TaxonomyTerm>();
				string error = taxonomyTerms?.Error;

				if (terms.Any())
				{
					return terms;
				}
				
				if (String.IsNullOrEmpty(error))
				{
					DMFUtilities.Trace.WriteInformation($"No TermSets returned, possible incorrect ID webUrl:{webUrl} termSetId:{termSetId} sspId:{sspId} lcid:{lcid} RequestId:{requestId}");
					return new List<TaxonomyTerm>();
				}

				DMFUtilities.Trace.WriteInformation($"Error:{error} webUrl:{webUrl} termSetId:{termSetId} sspId:{sspId} lcid:{lcid} RequestId:{requestId}");
				return GetGroupTermSets(webUrl, sspId, termSetId, lcid, requestId);
			}
			catch (Exception exception)
			{
				DMFUtilities.Trace.WriteError($"webUrl:{webUrl} termSetId:{termSetId} sspId:{sspId} lcid:{lcid} RequestId:{requestId} Exception:{exception}");
				return new List<TaxonomyTerm>();
			}
		}

		/// <summary>
		/// Has the same shape as the PickTermSets call but posts to GetTermSets. Request exceptions
		/// are not caught here and reach GetTermSetInfo's catch, which returns an empty list.
		/// </summary>
		private static IList<TaxonomyTerm> GetGroupTermSets(string webUrl, Guid sspId, Guid termGroupId, int lcid, Guid requestId)
		{
			TaxonomyTermSetsQueryInfo queryInfo = new TaxonomyTermSetsQueryInfo
			{
				sspId = sspId,
				guid = termGroupId,
				lcid = lcid
			};

			TaxonomyTerms taxonomyTerms =
				RequestHelper.GetJsonPostRequestData<RootObject<TaxonomyTerms>>(webUrl + "/_vti_bin/taxonomyinternalservice.json/GetTermSets", webUrl, queryInfo.ToString(), false, requestId)
				?.d;

			List<TaxonomyTerm> terms = taxonomyTerms?.Content ?? new List<TaxonomyTerm>();
			string error = taxonomyTerms?.Error;

			if (terms.Any())
			{
				return terms;
			}
			
			if (!String.IsNullOrEmpty(error))
			{
				DMFUtilities.Trace.WriteInformation($"No TermSets returned for Group Error:{error} webUrl:{webUrl} termSetId:{termGroupId} sspId:{sspId} lcid:{lcid} RequestId:{requestId}");
			}

			return new List<TaxonomyTerm>();
		}
		
		#endregion
		
	}
}
