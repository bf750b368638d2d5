/*
 * Creates or renames a SharePoint document set folder and can build subfolders under it. The two
 * entry points choose a path by whether a numbering list web URL was given. Without one, the
 * folder keeps the name passed in. With one, a generated name is written to the folder's
 * FileLeafRef and Title, along with the matter name and matter number when the item has those
 * columns. ConstructName fills GeneratedName and NameHasBeenTruncated, and the update steps read
 * GeneratedName and _matterNumber. Most failures are logged and swallowed, so callers see no
 * exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.Configurations.Interfaces;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Interop;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.CreateDocSet;

internal partial class DocSetBuilder
{
	/// <summary>
	/// FileLeafRef is the item's file or folder name, so writing it renames the folder itself.
	/// </summary>
	private const string TitleFieldName = "Title";
	private const string FileLeafRefFieldName = "FileLeafRef";
	private const string UniqueIdFieldName = "mvUniqueID";
	/// <summary>
	/// These hold the numbering list title and column names. Each falls back to a fixed default
	/// when the configuration value is null.
	/// </summary>
	private readonly string _numberingListTitle;
	private readonly string _matterNameFieldName;
	private readonly string _matterNumberFieldName;
	private readonly string _docSetNumFieldName;
	private readonly string _prefixFieldName;
	private readonly string _suffixFieldName;

	private readonly string _listNumPositionFieldName;

	/// <summary>
	/// This field is not readonly. Its value is copied to the matter number column when the folder
	/// is renamed.
	/// </summary>
	private string _matterNumber;
	private readonly string _webUrl;
	private readonly string _name;

	private readonly string _numberingListWebUrl;

	/// <summary>
	/// This is true only when the name part was cut to keep the whole name within 128 characters.
	/// </summary>
	internal bool NameHasBeenTruncated { get; private set; }

	/// <summary>
	/// It stays null until ConstructName runs, so callers fall back to _name when it is empty.
	/// </summary>
	internal string GeneratedName { get; private set; }

	internal DocSetBuilder(string webUrl, string name, IListConfiguration listConfiguration, IDocSetConfiguration docSetConfiguration, string numberingListWebUrl)
	{
		_webUrl = webUrl;
		_name = name;
		_numberingListTitle = listConfiguration.ListDisplayName ?? "MV Doc Set List";
		_docSetNumFieldName = listConfiguration.ListNoColumn ?? "mvDocsetNo";
		_prefixFieldName = listConfiguration.ListPrefix ?? "mvDocsetNumPrefix";
		_suffixFieldName = listConfiguration.ListSuffix ?? "mvDocsetNumSuffix";
		_listNumPositionFieldName = listConfiguration.ListNumPosition ?? "mvDocsetNumPosition";
		_matterNameFieldName = docSetConfiguration.DocSetNameColumn ?? "mvMatterName";
		_matterNumberFieldName = docSetConfiguration.DocSetNumberColumn ?? "mvMatterNumber";
		_numberingListWebUrl = numberingListWebUrl;
	}

	/// <summary>
	/// Without a numbering list URL, subfolders go under the existing folder named _name. Otherwise
	/// the folder is renamed first and the subfolders go under its new name.
	/// </summary>
	internal async Task CreateWithFoldersAsync(string selectedItemUrl, string selectedMenu)
	{
		//SP2685979-190
		if (string.IsNullOrEmpty(_numberingListWebUrl))
		{
			Logging.LogInformation($"{selectedMenu} does not exist.");
			await CreateFoldersAsync(selectedItemUrl, _name, selectedMenu);
		}
		else
		{
			await CreateWithFoldersUsingGeneratedNameAsync(selectedItemUrl, selectedMenu);
		}
	}

	//SP2685979-190
	internal async Task CreateAsync(string selectedItemPath)
	{
		if (string.IsNullOrEmpty(_numberingListWebUrl))
		{
			Logging.LogInformation($"{_numberingListWebUrl} does not exist.");
			await CreateInternalAsync(selectedItemPath);
		}
		else
		{
			await CreateUsingGeneratedNameAsync(selectedItemPath);
		}
	}

	/// <summary>
	/// The folder URL joins the parent URL and the name after trimming one trailing slash. For
	/// example, ".../Shared Documents/" and "Acme" give ".../Shared Documents/Acme". An exception
	/// in any folder ends the loop, and it is only logged.
	/// </summary>
	private async Task CreateFoldersAsync(string selectedItemUrl, string rootName, string selectedMenu)
	{
		try
		{
			using (var context = await AuthenticationManager.GetAuthenticatedContextAsync(_webUrl))
			{
				var docSetUri = selectedItemUrl.TrimEnd('/') + "/" + rootName;

				await context.ExecuteQueryAsync();
				var folders = FoldersBuilder.GetFolders(selectedMenu);
				foreach (var folder in folders)
				{
					await FoldersBuilder.CreateFoldersAsync(context, docSetUri, folder);
				}
			}
		}
		catch (Exception ex)
		{
			Logging.LogError(ex);
		}
	}

	/// <summary>
	/// The rename has its own try block, so a failure there still lets subfolder creation run.
	/// </summary>
	private async Task CreateWithFoldersUsingGeneratedNameAsync(string selectedItemUrl, string selectedMenu)
	{
		try
		{
			await GenerateNewNameAsync(selectedItemUrl);
			using (var context = await AuthenticationManager.GetAuthenticatedContextAsync(_webUrl))
			{
				// The matter name is read while the folder still lives at its old URL, _name,
				// before the rename.
				var matter = GetDocSetMatterName(context, selectedItemUrl, _name).Trim();

				var docSetUri = selectedItemUrl.TrimEnd('/') + "/" + _name;

				var item = docSetUri.GetFolderListItemByUrl(context);
				context.Load(item);
				await context.ExecuteQueryAsync();
				// KeyValuePair is a struct, so FirstOrDefault returns a pair with a null key when
				// the column is absent. Comparing against default therefore detects whether the
				// item has the column. A present column whose value is null still counts as
				// present.
				var matterNameKeyValuePair = item.FieldValues.FirstOrDefault(x => x.Key == _matterNameFieldName);
				if (!matterNameKeyValuePair.Equals(default(KeyValuePair<string, object>)))
				{
					// When the matter name is empty, the folder's current name is used instead.
					item[_matterNameFieldName] = string.IsNullOrEmpty(matter) ? _name : matter;
				}

				var fieldValueKayValuePair = item.FieldValues.FirstOrDefault(x => x.Key == _matterNumberFieldName);
				if (!fieldValueKayValuePair.Equals(default(KeyValuePair<string, object>)))
				{
					item[_matterNumberFieldName] = _matterNumber;
				}

				// Setting FileLeafRef renames the folder, and Title is given the same value.
				item[FileLeafRefFieldName] = GeneratedName;
				item[TitleFieldName] = GeneratedName;
				item.Update();
				await context.ExecuteQueryAsync();
			}
		}
		catch (Exception ex)
		{
			Logging.LogError(ex);
		}

		// GeneratedName can still be empty here if the rename step threw first, so the old name is
		// used.
		var rootName = string.IsNullOrEmpty(GeneratedName) ? _name : GeneratedName;
		await CreateFoldersAsync(selectedItemUrl, rootName, selectedMenu);
	}

	/// <summary>
	/// This does the same rename as CreateWithFoldersUsingGeneratedNameAsync but creates no
	/// subfolders.
	/// </summary>
	private async Task CreateUsingGeneratedNameAsync(string selectedItemPath)
	{
		try
		{
			await GenerateNewNameAsync(selectedItemPath);
			using (var context = await AuthenticationManager.GetAuthenticatedContextAsync(_webUrl))
			{
				var matter = GetDocSetMatterName(context, selectedItemPath, _name).Trim();

				var docSetUri = selectedItemPath.TrimEnd('/') + "/" + _name;
				var item = docSetUri.GetFolderListItemByUrl(context);
				context.Load(item);
				await context.ExecuteQueryAsync();
				var matterNameKeyValuePair = item.FieldValues.FirstOrDefault(x => x.Key == _matterNameFieldName);
				if (!matterNameKeyValuePair.Equals(default(KeyValuePair<string, object>)))
				{
					item[_matterNameFieldName] = string.IsNullOrEmpty(matter) ? _name : matter;
				}

				var matterNumberKeyValuePair =
					item.FieldValues.FirstOrDefault(x => x.Key == _matterNumberFieldName);
				if (!matterNumberKeyValuePair.Equals(default(KeyValuePair<string, object>)))
				{
					item[_matterNumberFieldName] = _matterNumber;
				}

				item[FileLeafRefFieldName] = GeneratedName;
				item[TitleFieldName] = GeneratedName;
				item.Update();
				await context.ExecuteQueryAsync();
			}
		}
		catch (Exception ex)
		{
			Logging.LogError(ex);
		}
	}

	//SP2685979-190
	private async Task CreateInternalAsync(string selectedItemPath)
	{
		// This only loads the existing folder's list item and changes no values.
		try
		{
			using (var context = await AuthenticationManager.GetAuthenticatedContextAsync(_webUrl))
			{
				var docSetUri = selectedItemPath.TrimEnd('/') + "/" + _name;

				var item = docSetUri.GetFolderListItemByUrl(context);


				context.Load(item);
				await context.ExecuteQueryAsync();
			}
		}
		catch (Exception ex)
		{
			Logging.LogError(ex);
		}
	}

	/// <summary>
	/// It returns an empty string when the column is missing, its value is null or any call fails.
	/// Listed characters are removed, so "AB/12#3" becomes "AB123".
	/// </summary>
	private async Task<string> GetDocSetMatterNumberAsync(string siteUrl, string selectedItemPath, string name)
	{
		var docSetNumber = string.Empty;
		try
		{
			using (var context = await AuthenticationManager.GetAuthenticatedContextAsync(siteUrl))
			{
				var docSetUrl = selectedItemPath.TrimEnd('/') + "/" + name;
				var item = docSetUrl.GetFolderListItemByUrl(context);
				context.Load(item);
				await context.ExecuteQueryAsync();
				if (item.FieldValues.ContainsKey(_matterNumberFieldName))
				{
					var matterNumberValue = item.FieldValues[_matterNumberFieldName];
					if (matterNumberValue != null)
					{
						docSetNumber = matterNumberValue.ToString();
						//clean string
						string[] invalidTitleCharacters =
							{ "~", "#", "%", "&", "*", "{", "}", @"\", ":", "<", ">", "?", "/", "+", "|" };
						foreach (var invalidTitleCharacter in invalidTitleCharacters)
						{
							docSetNumber = docSetNumber.Replace(invalidTitleCharacter, string.Empty);
						}
					}
				}
			}
		}
		catch (Exception ex)
		{
			Logging.LogError(ex);
		}

		return docSetNumber;
	}

	/// <summary>
	/// The match is ordinal and case-sensitive, unlike LoadItemFieldsAsync, which ignores case. A
	/// null collection gives false.
	/// </summary>
	private static bool HasField(string fieldInternalName, FieldCollection fields)
	{
		if (fields == null)
		{
			return false;
		}

		foreach (var field in fields)
		{
			var name = field?.InternalName;
			if (!string.IsNullOrEmpty(name) && name.Equals(fieldInternalName, StringComparison.Ordinal))
			{
				return true;
			}
		}

		return false;
	}

	/// <summary>
	/// The fields collection must already be loaded because it is enumerated here. The method
	/// always queues the number column and Id. It queues the position, prefix and suffix columns
	/// only when fields contains them. One ExecuteQueryAsync then fetches everything. The returned
	/// flags tell the caller which of those optional values it can read.
	/// </summary>
	private async Task<(bool numPositionKeyPresent, bool prefixKeyPresent, bool suffixKeyPresent)> LoadItemFieldsAsync(
		ClientRuntimeContext context, FieldCollection fields, ListItem item)
	{
		context.Load(
			item,
			i => i[_docSetNumFieldName],
			i => i.Id);

		bool hasNumPositionKey = false;
		bool hasPrefixKey = false;
		bool hasSuffixKey = false;

		foreach (var field in fields)
		{
			var name = field?.InternalName;
			if (string.IsNullOrWhiteSpace(name))
			{
				continue;
			}

			if (name.Equals(_listNumPositionFieldName, StringComparison.OrdinalIgnoreCase))
			{
				hasNumPositionKey = true;
				context.Load(item, i => i[_listNumPositionFieldName]);
			}
			else if (name.Equals(_prefixFieldName, StringComparison.OrdinalIgnoreCase))
			{
				hasPrefixKey = true;
				context.Load(item, i => i[_prefixFieldName]);
			}
			else if (name.Equals(_suffixFieldName, StringComparison.OrdinalIgnoreCase))
			{
				hasSuffixKey = true;
				context.Load(item, i => i[_suffixFieldName]);
			}
		}

		await context.ExecuteQueryAsync();

		return (hasNumPositionKey, hasPrefixKey, hasSuffixKey);
	}

	/// <summary>
	/// matterNumberPosition must not be null. For example, prefix "M-", number "42" and suffix "/A"
	/// give "M-42/A". With "END", the name is cut to 128 - 6 = 122 characters before "M-42/A" is
	/// appended, so the number stays whole.
	/// </summary>
	private void ConstructName(string matterNumberPosition, string matterNumber, string prefix, string suffix)
	{
		string formattedMatterNumber = prefix + matterNumber + suffix;

		var position = matterNumberPosition.ToUpperInvariant();
		switch (position)
		{
			case "END":
				var matterNameShortened = Truncate(_name, 128 - formattedMatterNumber.Length,
					out var isMatterNameShortened);
				//SP2685979-190

				GeneratedName = matterNameShortened + formattedMatterNumber;
				NameHasBeenTruncated = isMatterNameShortened;

				break;

			// With "NONE", the name is used unchanged and is never truncated.
			case "NONE":
				GeneratedName = _name;
				NameHasBeenTruncated = false;
				break;

			// Any other value, including unknown ones, puts the number first. It then cuts the
			// combined string to 128 characters, so only the end of the name is lost.
			default:
				GeneratedName = Truncate(formattedMatterNumber + _name, 128, out var isNameShortened);
				NameHasBeenTruncated = isNameShortened;
				break;
		}
	}

	/// <summary>
	/// For example, "Contract" with maxLength 4 returns "Cont" and sets the flag to true. A null or
	/// empty value is returned as it is.
	/// </summary>
	private static string Truncate(string value, int maxLength, out bool hasBeenTruncated)
	{
		if (string.IsNullOrEmpty(value))
		{
			hasBeenTruncated = false;
			return value;
		}
		if (value.Length <= maxLength)
		{
			hasBeenTruncated = false;
			return value;
		}
		hasBeenTruncated = true;

		return value.Substring(0, maxLength);
	}

	/// <summary>
	/// This uses the synchronous ExecuteQuery. On a missing value or an error it returns an empty
	/// string, and callers then use _name instead.
	/// </summary>
	private string GetDocSetMatterName(ClientContext context, string selectedItemPath, string docSetName)
	{
		var docSetMatterName = string.Empty;
		try
		{
			var docSetUrl = string.Concat(selectedItemPath.TrimEnd('/'), "/", docSetName);
			var item = docSetUrl.GetFolderListItemByUrl(context);
			context.Load(item, x => x[_matterNameFieldName]);
			context.ExecuteQuery();
			if (item?[_matterNameFieldName] != null)
			{
				docSetMatterName = item[_matterNameFieldName].ToString();
			}
		}
		catch (Exception ex)
		{
			Logging.LogError(ex);
		}

		return docSetMatterName;
	}
}
