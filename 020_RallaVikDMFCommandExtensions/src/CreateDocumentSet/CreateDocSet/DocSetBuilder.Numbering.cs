using System;
using System.Threading.Tasks;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.Interop;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.CreateDocSet;

internal partial class DocSetBuilder
{
	/// <summary>
	/// Takes the next number from the numbering list (the last item's number plus one, or the doc set's own
	/// matter number when it has one), formats it with the last item's prefix, suffix and position into
	/// GeneratedName, and records the number in the list.
	/// </summary>
	private async Task GenerateNewNameAsync(string selectedItemPath)
	{
		using (var context = await AuthenticationManager.GetAuthenticatedContextAsync(_numberingListWebUrl))
		{
			var list = context.Web.Lists.GetByTitle(_numberingListTitle);
			context.Load(list, l => l.Fields);
			await context.ExecuteQueryAsync();

			var lastItem = await new NumberingListHelper(context, _numberingListTitle, _docSetNumFieldName).GetLastValidListItemAsync();
			int nextNumber = int.TryParse(lastItem?[_docSetNumFieldName]?.ToString(), out int lastNumber) ? lastNumber + 1 : 1;
			string position = string.Empty, prefix = string.Empty, suffix = string.Empty;
			if (lastItem != null)
			{
				var (hasPosition, hasPrefix, hasSuffix) = await LoadItemFieldsAsync(context, list.Fields, lastItem);
				position = hasPosition ? lastItem[_listNumPositionFieldName]?.ToString() ?? string.Empty : string.Empty;
				prefix = hasPrefix ? lastItem[_prefixFieldName]?.ToString() ?? string.Empty : string.Empty;
				suffix = hasSuffix ? lastItem[_suffixFieldName]?.ToString() ?? string.Empty : string.Empty;
			}

			_matterNumber = await GetDocSetMatterNumberAsync(_webUrl, selectedItemPath, _name);
			if (string.IsNullOrEmpty(_matterNumber))
			{
				_matterNumber = nextNumber.ToString();
			}

			ConstructName(position, _matterNumber, prefix, suffix);

			var newItem = list.AddItem(new ListItemCreationInformation());
			newItem[TitleFieldName] = GeneratedName;
			newItem[UniqueIdFieldName] = Guid.NewGuid().ToString();
			newItem[_docSetNumFieldName] = nextNumber;
			newItem.Update();
			await context.ExecuteQueryAsync();
		}
	}
}
