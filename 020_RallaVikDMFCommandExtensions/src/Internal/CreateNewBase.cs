/*
 * Works out the name and number for a newly created item and records them in a SharePoint
 * numbering list. TryDetermineNameAndNumber either passes the user's name and number through or,
 * when a numbering list web is set, builds them from that list. In that case it reads the last
 * list item, adds one to its item number, and assembles the name from prefix and suffix formulas
 * and a number position. TryRunPostValidationCommands then produces the final name, number and
 * leaf URL. TryUpdateNumberingList writes the result back as a new list row.
 */
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.NewLibrary.Web;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.DMF.Interop;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    public abstract partial class CreateNewBase
    {
        private const string TitleFieldName = "Title";
        private const string UniqueIdFieldName = "mvUniqueID";
        protected readonly string NumberingListWebUrl;
        protected readonly string NumberingListTitle;

        protected bool ValidationDisabled { get; set; }
        protected List<ValidationModel> ValidationModels { get; set; }
        protected ExtendedProperties ExtendedProperties { get; set; }

        protected string LeafUrlPrefix { get; set; }
        protected string ItemNoFieldName { get; set; }
        protected string PrefixFieldName { get; set; }
        protected string SuffixFieldName { get; set; }
        protected string NumPositionFieldName { get; set; }

        protected CreateNewBase(string numberingListWebUrl, string numberingListTitle)
        {
            NumberingListWebUrl = numberingListWebUrl;
            NumberingListTitle = numberingListTitle;
        }

        /// <summary>
        /// numberProvidedByUser is true for any non-blank number, even when the numbering list
        /// builds the name. A blank resulting name counts as failure, and exceptions are logged and
        /// leave both outputs null.
        /// </summary>
        protected virtual bool TryDetermineNameAndNumber(string name, string number, out bool numberProvidedByUser, out string newName, out string newNumber)
        {
            numberProvidedByUser = !string.IsNullOrWhiteSpace(number);

            try
            {
                if (!string.IsNullOrWhiteSpace(NumberingListWebUrl))
                {
                    newName = GenerateNewName(name, number, out newNumber);
                }
                else
                {
                    newName = name;
                    newNumber = number;
                }

                if (string.IsNullOrWhiteSpace(newName))
                {
                    Logging.LogError("Failed to determine the new name.");
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                newName = null;
                newNumber = null;
                return false;
            }
        }

        /// <summary>
        /// With validation disabled, a user-supplied number is used as the leaf URL directly;
        /// otherwise LeafUrlPrefix goes in front, so prefix "DOC-" and number "42" give "DOC-42".
        /// With validation enabled, ValidationHelper builds the result from the same inputs.
        /// </summary>
        protected virtual bool TryRunPostValidationCommands(string name, string number, bool numberProvidedByUser, out PostValidationResult postValidationResult)
        {
            if (ValidationDisabled)
            {
                string leafUrl = numberProvidedByUser ? number : LeafUrlPrefix + number;
                postValidationResult = new PostValidationResult(name, number, leafUrl, numberProvidedByUser);
                return true;
            }

            return ValidationHelper.TryExecutePostValidationCommands(ValidationModels, name, number, numberProvidedByUser, LeafUrlPrefix, out postValidationResult);
        }

        /// <summary>
        /// Blocks on the async generation through AsyncHelper.RunSync so the synchronous Try method
        /// can use it. An error returned in the tuple is rethrown here, and
        /// TryDetermineNameAndNumber's catch then turns it into false.
        /// </summary>
        private string GenerateNewName(string nameBase, string numberOverride, out string newNumber)
        {
            string newName = string.Empty;
            string newNum = string.Empty;
            Exception error = null;

            AsyncHelper.RunSync(async () =>
            {
                (newName, newNum, error) = await GenerateNameAndNumberAsync(nameBase, numberOverride);
            });

            if (error != null)
            {
                throw error;
            }
            newNumber = newNum;
            return newName;
        }

        /// <summary>
        /// The list handle is resolved with ExecuteQuery before the last item is read. The next
        /// number is the last item's ItemNoFieldName value plus one. A non-null numberOverride
        /// replaces the generated number, even an empty string, because only null falls through ??.
        /// The prefix and suffix come from site field formulas.
        /// </summary>
        private async Task<(string newName, string newNumberString, Exception error)> GenerateNameAndNumberAsync(string nameBase, string numberOverride)
        {
            using (var ctx = await AuthenticationManager.GetAuthenticatedContextAsync(NumberingListWebUrl))
            {
                List numberingList = ctx.Web.Lists.GetByTitle(NumberingListTitle);
                ctx.ExecuteQuery();

                ListItem lastItem = await GetLastItemFromNumberingListAsync(numberingList, ctx);
                int nextItemNumber = GetNextNumber(lastItem, ItemNoFieldName, 1);

                string formattedNumber = numberOverride ?? GetFormattedNumberingListNumber(lastItem, nextItemNumber);
                string name = FormatNameString(nameBase, GetFormulaValue(ctx.Web.Fields, PrefixFieldName), formattedNumber, GetFormulaValue(ctx.Web.Fields, SuffixFieldName), GetNumPosition(ctx.Web.Fields, NumPositionFieldName));
                return (name, formattedNumber, null);
            }
        }

        /// <summary>
        /// Returns null when no calculated formula is found; otherwise it strips every '=' and '"',
        /// so the formula ="PRJ-" becomes PRJ-.
        /// </summary>
        private static string GetFormulaValue(FieldCollection fields, string fieldName)
        {
            if (!fields.TryGetCalculatedFormula(fieldName, out string fieldFunction))
            {
                return null;
            }

            return fieldFunction.Replace("=", string.Empty).Replace("\"", string.Empty);
        }

        /// <summary>
        /// A stored value of "41" gives 42. A null item, a missing field or non-integer text
        /// returns defaultValue instead.
        /// </summary>
        private int GetNextNumber(ListItem listItem, string fieldName, int defaultValue)
        {
            if (listItem != null && int.TryParse(GetFieldStringValue(listItem, fieldName), out int result))
            {
                result++;
                return result;
            }

            return defaultValue;
        }

        /// <summary>
        /// Returns null for a null item, an absent field or a null field value.
        /// </summary>
        protected virtual string GetFieldStringValue(ListItem listItem, string fieldName)
        {
            if (listItem != null && listItem.FieldValues.TryGetValue(fieldName, out object value))
            {
                return value?.ToString();
            }

            return null;
        }

        /// <summary>
        /// Opens its own authenticated context, separate from the one used during generation. The
        /// new row gets the name as Title, a fresh GUID in mvUniqueID and the number in
        /// ItemNoFieldName, the field GetNextNumber reads. The second ExecuteQuery commits the row,
        /// and failures are logged and return false.
        /// </summary>
        protected virtual bool TryUpdateNumberingList(PostValidationResult result)
        {
            try
            {
                using (ClientContext context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(NumberingListWebUrl)))
                {
                    List numberingList = context.Web.Lists.GetByTitle(NumberingListTitle);
                    context.ExecuteQuery();

                    ListItemCreationInformation itemCreateInfo = new ListItemCreationInformation();
                    ListItem newListItem = numberingList.AddItem(itemCreateInfo);

                    newListItem[TitleFieldName] = result.Name;
                    newListItem[UniqueIdFieldName] = Guid.NewGuid().ToString();
                    newListItem[ItemNoFieldName] = result.Number;
                    newListItem.Update();

                    context.ExecuteQuery();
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
