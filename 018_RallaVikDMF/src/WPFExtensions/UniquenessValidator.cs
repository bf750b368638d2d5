/*
 * Checks whether an item's values for fields marked as requiring unique values clash with other
 * items. Validate gathers those values through GetEnforcedUniqueFields and first compares them in
 * memory against queued uploads via validateWithPendingUploads. Only when no queued upload clashes
 * does it send them to the DMF service's ValidateLiteItems call. Conflicts come back as a
 * ValidateItemsArg whose Items hold the clashing values. IsUniqueFieldValue is a separate
 * single-value check that goes straight to the service's ValidateItems.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.DMF.WPFExtensions.FileOperations;
using RallaVik.DMF.ServiceProxy;
using System.Text.RegularExpressions;
using DMFUtilities;

namespace RallaVik.DMF.WPFExtensions
{
    using DMF = RallaVik.SharePoint.WebServices.DMF.DMF;

    /// <summary>
    /// Stateless helpers; every service check creates its own DMFServiceClient from the list or
    /// folder URL and the given server.
    /// </summary>
    internal static class UniquenessValidator
    {
        public static DMF.ValidateItemsArg Validate(List<FieldValue> fieldValues, ImvSpList list, miveRenListItem item, List<IUploadFileInfo> pendingUploads, string filename, Server server)
        {
            // The request holds exactly one item, whose Id falls back to an empty string when item
            // is null.
            var enforceUniqueFieldsArg = new DMF.ValidateItemsArg()
            {
                LibraryName = list.Title,
                Items = new[] { new DMF.validateItem { Id = item?.Id ?? string.Empty, Values = GetEnforcedUniqueFields(fieldValues).ToArray() } }
            };

            // The in-memory check against queued uploads runs before any network call, and a local
            // match is returned at once without contacting the service.
            if (pendingUploads != null) // validate against pending uploads FIRST
            {
                var pendingValidationResult = validateWithPendingUploads(enforceUniqueFieldsArg, pendingUploads);
                if (pendingValidationResult != null && pendingValidationResult.Items.Any())
                    return pendingValidationResult; // We've found a match
            }
            
            var notUniqueItems = new DMF.ValidateItemsArg();
            // Keyed by internal field name, each array holds displayName, fieldName, fieldType,
            // value and Id at positions 0 to 4, and the conversion below reads them back by those
            // same positions; a repeated field name makes Add throw here, before the try block.
            var notUniqueItemsList = new Dictionary<string, string[]>();
            foreach (var validateItem in enforceUniqueFieldsArg.Items)
            {
                foreach (var validateFieldValue in validateItem.Values)
                {
                    var dmfItem = new[] { validateFieldValue.displayName, validateFieldValue.fieldName, validateFieldValue.fieldType, validateFieldValue.value,
                        validateItem.Id };
                    notUniqueItemsList.Add(validateFieldValue.fieldName, dmfItem);
                }
            }

            // With no enforced-unique fields there is nothing to check, so the empty arg is
            // returned without calling the service.
            if (notUniqueItemsList.Count <= 0) return notUniqueItems;

            // validate against SharePoint Lite Items list
            try
            {
                var validateService = new DMFServiceClient(list.ListUrl, server);
                var notUnique = validateService.ValidateLiteItems(list.ListUrl, notUniqueItemsList, filename);

                // An empty service answer becomes an explicit zero-length Items array.
                if (!notUnique.Any())
                {
                    // return a collection with no items...
                    notUniqueItems.Items = new DMF.validateItem[0];
                    return (notUniqueItems);
                }

                var newNotUniqueItemsList = new List<DMF.validateItem>();
                foreach (var nuItem in notUnique)
                {
                    // Each non-unique entry from the service becomes its own validateItem carrying
                    // one value, with its Id taken from position 4.
                    var vItem = new DMF.validateItem
                    {
                        Id = nuItem.Value[4],
                        Values = new[]
                        {
                            new DMF.validateFieldValue
                            {
                                displayName = nuItem.Value[0],
                                fieldName = nuItem.Value[1],
                                fieldType = nuItem.Value[2],
                                value = nuItem.Value[3]
                            }
                        }
                    };

                    newNotUniqueItemsList.Add(vItem);
                }

                notUniqueItems.Items = newNotUniqueItemsList.ToArray();
                return notUniqueItems;
            }
            catch (Exception e)
            {
                // A failure creating the client or calling the service is only logged; the method
                // then returns notUniqueItems as it stands, without a server result.
                Trace.WriteError(e.Message);
            }

            return notUniqueItems;
        }

        internal static IList<DMF.validateFieldValue> GetEnforcedUniqueFields(IEnumerable<FieldValue> fieldValues)
        {
            // validate that we have unique values for the sharepoint list

            var validateFieldValues = new List<DMF.validateFieldValue>();

            foreach (var fieldValue in fieldValues)
            {
                if (!fieldValue.Field.EnforceUniqueValues)
                    continue;

                var fieldVal = new DMF.validateFieldValue
                {
                    fieldName = fieldValue.Field.InternalName,
                    displayName = fieldValue.Field.DisplayName,
                    fieldType = fieldValue.Field.Type
                };

                // One selected term supplies its Value; two or more selected terms fall through to
                // the else branch like a field with no terms.
                if (fieldValue.SelectedTerms.Count == 1)
                {
                    fieldVal.value = fieldValue.SelectedTerms.First().Value; // for single-select term sets, just use the term's value
                }
                else
                {
                    // A User field with at least one selected person uses the first person's
                    // DisplayName; a User field with nobody selected, or any other type, uses
                    // DisplayValue.
                    fieldVal.value = fieldVal.fieldType == "User" && fieldValue.SelectedPeople.Count > 0 ? fieldValue.SelectedPeople[0].DisplayName : fieldValue.DisplayValue;
                }
                validateFieldValues.Add(fieldVal);
            }

            return validateFieldValues;
        }

        private static DMF.ValidateItemsArg validateWithPendingUploads(DMF.ValidateItemsArg arg, List<IUploadFileInfo> pendingUploads)
        {
            // Because we're not submitting pending uploads, we need to compare the enforced unique values against
            // the fieldValues that are queued up for upload and check for matches
            var newArg = new DMF.ValidateItemsArg();
            var newItems = new List<DMF.validateItem>();
            var newValues = new List<DMF.validateFieldValue>();
            foreach (var validateItem in arg.Items)
            {
                foreach (var uniqueFieldVal in validateItem.Values)
                {
                    // Empty values are skipped, so they can never be reported as duplicates of a
                    // queued upload.
                    if (string.IsNullOrEmpty(uniqueFieldVal.value))
                        continue;

                    var uniqueVal = uniqueFieldVal.value;
                    if (uniqueFieldVal.fieldType == "Number" || uniqueFieldVal.fieldType == "Currency")
                    {
                        // Number and Currency values are reduced to digits, plus, minus and dot,
                        // then reparsed and reformatted; with a dot decimal separator, "$1,234.50"
                        // becomes "1234.50", parses to 1234.5 and is compared as "1234.5".
                        Regex nonDigitsOrDecimal = new Regex(@"[^\d+\-\.]");
                        uniqueVal = nonDigitsOrDecimal.Replace(uniqueVal, "");
                        double uniqueNumber;
                        if (double.TryParse(uniqueVal, out uniqueNumber))
                            uniqueVal = uniqueNumber.ToString();
                    }

                    var dmfValidationItem = new DMF.validateItem();
                    var matchedFiles = new List<IUploadFileInfo>();
                    foreach (var pendingUpload in pendingUploads)
                    {
                        // Uploads whose metadata is not complete take no part in the comparison.
                        if (!pendingUpload.metadataComplete)
                            continue;

                        foreach (var upFieldValue in pendingUpload.fieldValues)
                        {
                            var comparisonFieldValue = upFieldValue.DisplayValue;
                            if (string.IsNullOrEmpty(comparisonFieldValue))
                                continue;
                            // The same normalization is applied to the upload's value, so
                            // "1,234.5" on one side and "$1234.50" on the other both compare as
                            // "1234.5".
                            if (upFieldValue.Field.Type == "Number" || upFieldValue.Field.Type == "Currency")
                            {
                                Regex nonDigitsOrDecimal = new Regex(@"[^\d+\-\.]");
                                comparisonFieldValue = nonDigitsOrDecimal.Replace(comparisonFieldValue, "");
                                double comparisonNumber;
                                if (double.TryParse(comparisonFieldValue, out comparisonNumber))
                                    comparisonFieldValue = comparisonNumber.ToString();
                            }

                            // Upload fields are paired by their reformatted internal name against
                            // the "ows_"-prefixed name of the checked field; the values must then
                            // be equal as strings, with case counted.
                            if (upFieldValue.Field.InternalName != null && upFieldValue.Field.InternalNameReformatted == "ows_" + uniqueFieldVal.fieldName && comparisonFieldValue == uniqueVal)
                            {
                                matchedFiles.Add(pendingUpload);
                                // The reported conflict uses the queued upload's field metadata
                                // together with the normalized value that matched.
                                var newValue = new DMF.validateFieldValue();
                                newValue.fieldName = upFieldValue.Field.InternalName;
                                newValue.displayName = upFieldValue.Field.DisplayName;
                                newValue.fieldType = upFieldValue.Field.Type;
                                newValue.value = uniqueVal;
                                newValues.Add(newValue);
                            }
                        }
                    }

                    dmfValidationItem.Values = newValues.ToArray();
                    // An item is added only when at least one queued upload matched; its Id is
                    // never set.
                    if (matchedFiles.Count > 0)
                    {
                        newValues.Add(uniqueFieldVal);
                        if (newArg.Items == null)
                        {
                            newItems.Add(dmfValidationItem);
                        }
                        else if (!newArg.Items.Contains(dmfValidationItem))
                        {
                            newItems.Add(dmfValidationItem);
                        }
                    }
                }
            }

            newArg.Items = newItems.ToArray();
            return newArg;
        }

        internal static bool IsUniqueFieldValue(miveRenFolder destFolder, Field field, string val, Server server)
        {
            // Only name, type and value are sent, with no display name or item Id.
            var dmfItem = new DMF.validateFieldValue
            {
                fieldName = field.InternalName,
                fieldType = field.Type,
                value = val
            };

            var newDmfItem = new DMF.validateItem { Values = new[] { dmfItem } };

            var tagType = new DMF.ValidateItemsArg
            {
                Items = new[] { newDmfItem },
                LibraryName = destFolder.Title
            };

            // There is no try/catch here, so service failures reach the caller; the value counts
            // as unique when the service returns no items.
            var dmfService = new DMFServiceClient(destFolder.ListUrl, server).ValidateItems(tagType);
            return !dmfService.Items.Any();
        }

    }
}
