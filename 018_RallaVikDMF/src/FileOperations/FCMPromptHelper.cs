/*
 * Builds the metadata applied to each file in a copy or move between two folders, which may sit on
 * different servers. For every file, PromptMetadataAsync gathers the source item's values and
 * resolves the destination content types. Those types are loaded once by GetAllContentTypesAsync
 * and cloned for each file. It then decides which source values can be carried over, shows a
 * property dialog when needed and stores the resulting field values on the FileMoveInfo. State
 * kept between calls lets later files in a batch skip or prefill the dialog: the reused content
 * type, reused field values, unique values already assigned and the cancel-remaining flag.
 * contentTypeCache must be assigned before the first call, and callers keep
 * remainingFilesMetadataPrompt current.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceProxy.Cache;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Xml.Linq;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Workers;
using DMFUtilities;
using miveRenFolder = RallaVik.SharePoint.Types.miveRenFolder;
using miveRenList = RallaVik.SharePoint.Types.miveRenList;

namespace RallaVik.DMF.FileOperations
{
    /// <summary>
    /// State in the fields below persists across PromptMetadataAsync calls, so one instance serves
    /// a whole batch of files and carries earlier answers forward.
    /// </summary>
    class FCMPromptHelper
    {
        private miveRenFolder destFolder;
        private miveRenFolder sourceFolder;
        /// <summary>
        /// Set only when the user chooses to cancel all remaining files. Every later call then
        /// marks its file cancelled at once.
        /// </summary>
        private bool cancelRemaining;
        /// <summary>
        /// Number of files still to prompt, counting the current one. It is read here but never
        /// changed, so the caller must update it.
        /// </summary>
        public int remainingFilesMetadataPrompt;

        /// <summary>
        /// Folder Details for destination folder
        /// </summary>
        private RallaVik.SharePoint.WebServices.DMF.DMF.FolderMetadataInfo destFolderDetails;
        /// <summary>
        /// Internal name and display value of each enforce-unique field already given to an earlier
        /// file in this batch. It keeps a copied value from being offered twice and rejects
        /// duplicates typed into the dialog.
        /// </summary>
        private List<KeyValuePair<string, string>> uniqueFieldValues = new List<KeyValuePair<string, string>>();
        /// <summary>
        /// Name of the content type chosen when the user asked to reuse properties. It stays null
        /// until then, and afterwards it becomes the target for later files and supplies that
        /// type's defaults.
        /// </summary>
        private string reuseContentType;
        /// <summary>
        /// Becomes true once the user asks to reuse properties. From then on copied columns are no
        /// longer shown in the dialog, and the dialog may be skipped.
        /// </summary>
        private bool reuseProperties;
        /// <summary>
        /// Destination document content types, loaded once per instance. Each file works on clones,
        /// so removing fields for one file does not affect the next.
        /// </summary>
        private List<miveRenContentType> allContentTypes;
        /// <summary>
        /// Must be assigned before the first call, because GetAllContentTypesAsync reads it.
        /// </summary>
        public ContentTypeCache contentTypeCache;
        private FileCopyMover.MoveModeEnum moveMode;
        /// <summary>
        /// Kept so that fixPersonFields can reach the current file's values.
        /// </summary>
        private FileCopyMover.FileMoveInfo fmi;
        /// <summary>
        /// Values the user chose to reuse, holding at most one entry per internal name because each
        /// is removed before its replacement is added.
        /// </summary>
        private List<FieldValue> reuseFields = new List<FieldValue>();
        public Server SourceServer { get; private set; }
        public Server DestServer { get; private set; }
        public UIBackgroundWorker ProgressWorker { get; set; }
        /// <summary>
        /// Copied values shown as editable columns for the current file only. They are cleared at
        /// the start of each call and read later when the user picks reuse.
        /// </summary>
        private List<FieldValue> reuseMetadataColumns = new List<FieldValue>();

        /// <summary>
        /// Stores the two folders and the two servers. Source lookups go to sourceserver, and all
        /// destination lookups, validation and prompting go to destserver.
        /// </summary>
        public FCMPromptHelper(miveRenFolder dest, miveRenFolder source, Server sourceserver, Server destserver)
        {
            this.destFolder = dest;
            this.sourceFolder = source;
            this.SourceServer = sourceserver;
            this.DestServer = destserver;
        }

        /// <summary>
        /// Adds a progress worker, which is hidden before each property dialog opens.
        /// </summary>
        public FCMPromptHelper(miveRenFolder dest, miveRenFolder source, UIBackgroundWorker worker, Server sourceserver, Server destserver) : this(dest, source, sourceserver, destserver)
        {
            this.ProgressWorker = worker;
        }
        /// <summary>
        /// On first use it fetches the destination folder details and caches them. The parent list
        /// id is parsed as a Guid, with Guid.Empty used when parsing fails. The name is then
        /// matched case-insensitively against the folder's content type order.
        /// </summary>
        private bool contentTypeExists(string contentTypeName)
        {
            if (destFolderDetails == null)
            {
                Guid id;
                DMFServiceClient dmfSvrClt = new DMFServiceClient(destFolder.fullFolderURL, DestServer);
                destFolderDetails = dmfSvrClt.GetFolderDetails(destFolder.siteURL, destFolder.fullFolderURL, Guid.TryParse(destFolder.parentListId, out id) ? id : Guid.Empty, true);
            }
            return destFolderDetails.ContentTypeOrder.Where(x => x.Name.Equals(contentTypeName, StringComparison.InvariantCultureIgnoreCase)).Any();
        }
        /// <summary>
        /// Fills fmi.fieldValues for one file, or sets fmi.cancelled or fmi.error instead.
        /// isFirstItem changes only how never-reuse columns are treated.
        /// </summary>
        internal async Task PromptMetadataAsync(FileCopyMover.FileMoveInfo fmi, FileCopyMover.MoveModeEnum moveModeEnum, bool isFirstItem)
        {
            moveMode = moveModeEnum;
            this.fmi = fmi;
            // After a cancel-all, each later file is marked cancelled without any server calls.
            if (cancelRemaining)
            {
                fmi.cancelled = true;
                return;
            }
            if (fmi.values == null)
            {
                fmi.values = fmi.sourceItem.Values;
            }
            // add any fields that don't have a value, for the people picker to be added to
            addEmptySourceFields(fmi);
            // discover new fieldvalues collection
            if (fmi.fieldValues == null)
            {
                fmi.fieldValues = new List<FieldValue>();
            }
            // The unique id is taken out so it is not handled as a copied field, then put back
            // after the prompter is initialised. If the id is absent it comes back as an empty
            // string.
            string uniqueIdValue = "";
            if (fmi.values.ContainsKey("ows_UniqueId"))
            {
                uniqueIdValue = fmi.values["ows_UniqueId"];
            }
            fmi.values.Remove("ows_UniqueId");
            // The source content type is kept only if the destination has it and the reuse setting
            // is on. Because contentTypeExists is evaluated first, it always runs, which populates
            // destFolderDetails for later use.
            string targetContentTypeName = fmi.sourceItem.ContentType;
            if (!(contentTypeExists(targetContentTypeName) && DMFSettings.Current.ReuseContentTypeOnCopyMove.Value)) //Cannot resolve content type as source content type does not exist in the destination.
                targetContentTypeName = "";
            // Falls back to the content type reused from an earlier file. Before any reuse this is
            // null, and the lookup then finds no target.
            if (String.IsNullOrEmpty(targetContentTypeName))
                targetContentTypeName = reuseContentType; //The If the property dialog was already displayed and a content type was selected, send it to the ContentTypeHelper and set the value
            (List<miveRenContentType> contentTypes, miveRenContentType targetContentType) = await GetContentTypesAsync(targetContentTypeName);
            // Chooses the content types whose fields are scanned: all of them when several exist
            // and the reuse setting is off, otherwise just the target, or all when no target was
            // found.
            List<miveRenContentType> lastContentType = new List<miveRenContentType>(); ;
            if (contentTypes.Count > 1 && !DMFSettings.Current.ReuseContentTypeOnCopyMove.Value) // DMF 3.79.3 - support for configuring how content types should be handled.
            {
                targetContentType = null;
                lastContentType.AddRange(contentTypes);
            }
            else if (targetContentType != null)
                lastContentType.Add(targetContentType);
            else
                lastContentType.AddRange(contentTypes);
            // In server-to-server modes, person values are dropped here. reuseFields applied just
            // below can still put a value back.
            fixPersonFields(lastContentType);

            // fields only feeds the count that decides whether the dialog is needed. fieldValues
            // holds the copied values passed to the prompter and possibly to the file.
            List<Field> fields = new List<Field>();
            List<FieldValue> fieldValues = new List<FieldValue>();
            if (reuseMetadataColumns != null)
                reuseMetadataColumns.Clear();
            // Writes values reused from earlier files into this file's values. Missing multi-value
            // entries are joined with ";#", so choices A and B become "A;#B". Keys that already
            // exist are overwritten with the display value.
            foreach (FieldValue fv in reuseFields)
            {
                if (!fmi.values.ContainsKey(fv.Field.InternalNameReformatted))
                {
                    if (fv.Field.Type == "MultiChoice" || fv.Field.Type == "LookupMulti")
                    {
                        string val = string.Empty;
                        foreach (RallaVik.SharePoint.Types.Field.Choice choice in fv.SelectedChoices)
                        {
                            if (string.IsNullOrEmpty(val))
                                val = choice.DisplayName;
                            else
                                val += ";#" + choice.DisplayName;
                        }
                        fmi.values.Add(fv.Field.InternalNameReformatted, val);
                    }
                    else
                    {
                        fmi.values.Add(fv.Field.InternalNameReformatted, fv.DisplayValue);
                    }
                    if (fv.SelectedPeople == null || fv.SelectedPeople.Count <= 0)
                        continue;
                }
                else
                    fmi.values[fv.Field.InternalNameReformatted] = fv.DisplayValue;
            }
            // Names of never-reuse columns whose copied value was dropped so that the destination
            // default applies.
            List<string> metadataColsToHide = new List<string>();
            foreach (miveRenContentType ct in lastContentType)
            {
                List<Field> fieldsToHide = new List<Field>();
                //resue field values.
                foreach (Field f in ct.Fields)
                {
                    // Never-reuse columns are listed as bracketed names and matched
                    // case-insensitively as substrings, so "[Title][Status]" catches Status. They
                    // always apply on the first item, and on later items only when the
                    // use-these-values option is off.
                    bool shouldMetadataColBeHidden = false;
                    if (!string.IsNullOrEmpty(DMFSettings.Current.ColumnsToNeverReuse.Value))
                    {
                        if (isFirstItem || (!isFirstItem && !DMFSettings.Current.EnableUseTheseValuesField.Value))
                        {
                            if ((DMFSettings.Current.ColumnsToNeverReuse.Value.ToUpper().Contains($"[{f.InternalName.ToUpper()}]") ||
                                DMFSettings.Current.ColumnsToNeverReuse.Value.ToUpper().Contains($"[{f.InternalNameReformatted.ToUpper()}]")))
                            {
                                shouldMetadataColBeHidden = true;
                            }
                        }
                    }
                    // The content type column counts as incompatible when the reuse setting is off
                    // and the user has not chosen reuse. Other columns are compatible when the
                    // source and destination fields share a type.
                    bool sameFieldType = true;
                    if (f.InternalNameReformatted == "ows_ContentType" && !DMFSettings.Current.ReuseContentTypeOnCopyMove.Value && !reuseProperties)
                        sameFieldType = false;
                    else if (sourceFolder.Fields.GetFieldByInternalName(f.InternalNameReformatted) != null)
                        sameFieldType = sourceFolder.Fields.GetFieldByInternalName(f.InternalNameReformatted).Type == destFolder.Fields.GetFieldByInternalName(f.InternalNameReformatted).Type;
                    // Removing the value keeps a copy from being carried across into a field of a
                    // different type.
                    if (!sameFieldType)
                        fmi.values.Remove(f.InternalNameReformatted);
                    string formattedInternalName = string.Empty;
                    if (!shouldMetadataColBeHidden && (fmi.values.ContainsKey(f.InternalNameReformatted) || fmi.values.ContainsKey("ows_mv" + f.InternalName)) && sameFieldType)
                    {
                        // The "ows_mv" key is preferred when both forms exist.
                        formattedInternalName = (fmi.values.ContainsKey("ows_mv" + f.InternalName)) ? "ows_mv" + f.InternalName : f.InternalNameReformatted;
                        string val = fmi.values[formattedInternalName];
                        FieldValue fv = null;
                        // Business data values are wrapped together with the field id.
                        if (f.Type == "BusinessData")
                        {
                            Guid id = f.Id;
                            RallaVik.SharePoint.Types.BDCResult bdc = new SharePoint.Types.BDCResult(id.ToString(), val);
                            fv = new FieldValue(f, bdc);
                        }
                        else if (val == "")
                        {
                            fv = new FieldValue(f, val);
                            FieldValue userFieldValue = reuseFields.Find(x => x.Field.InternalNameReformatted == formattedInternalName);
                            if (userFieldValue?.SelectedPeople != null)
                            {
                                foreach (miveRenPersonOrGroup person in userFieldValue.SelectedPeople)
                                {
                                    fv.SelectedPeople.Add(person);
                                }
                            }
                        }
                        else
                        {
                            // Only the text before the first comma is kept, which drops the
                            // description part of a stored URL value.
                            if (f.Type == "URL")
                            {
                                val = val.Split(',')[0].Trim();
                            }
                            fv = new FieldValue(f, val);
                        }
                        // Each copied value is checked against the destination folder before it is
                        // used.
                        bool isFieldValueValid = FieldValueValidator.Validate(new List<FieldValue>() { fv }, destFolder.fullFolderURL, DestServer).Valid;
                        // A valid, non-unique value is added once per internal name. It is hidden
                        // from the dialog when the display setting is off, when the field is
                        // built-in or reserved, or once reuse is chosen. Otherwise it is shown and
                        // tracked for reuse.
                        if (isFieldValueValid && !f.EnforceUniqueValues && sameFieldType)
                        {
                            // avoid duplicates as we go along
                            if (fieldValues.Find(x => x.Field.InternalName == f.InternalName) == null)
                            {
                                fieldValues.Add(fv);
                            }
                            if (!DMFSettings.Current.DisplayMetadataColumnsOnCopyMove.Value)
                            {
                                fieldsToHide.Add(f);
                            }
                            else if (!Fields.IsBuiltInField(f.InternalName) && !Field.IsDMFCustomField(f.InternalName) && !Field.IsDMFReservedField(f.InternalName) && !reuseProperties)
                            {
                                fields.Add(f);
                                reuseMetadataColumns.Add(fv);
                            }
                            else
                            {
                                fieldsToHide.Add(f);
                            }
                        }
                        else if (isFieldValueValid && f.EnforceUniqueValues && !string.IsNullOrEmpty(val) && sameFieldType)
                        {
                            //Do not display the unique value if it's already been used.
                            bool uniqueValue = uniqueFieldValues.Count(x => x.Key == f.InternalName && x.Value == val) == 0;
                            if (uniqueValue)
                            {
                                uniqueValue = UniquenessValidator.IsUniqueFieldValue(destFolder, f, val, DestServer);
                            }

                            if (uniqueValue)
                            {
                                if (fieldValues.Find(x => x.Field.InternalName == f.InternalName) == null)
                                {
                                    fieldValues.Add(fv);
                                }
                                if (!DMFSettings.Current.DisplayMetadataColumnsOnCopyMove.Value)
                                {
                                    fieldsToHide.Add(f);
                                }
                                else if (!Fields.IsBuiltInField(f.InternalName) && !Field.IsDMFCustomField(f.InternalName) && !Field.IsDMFReservedField(f.InternalName) && !reuseProperties)
                                {
                                    fields.Add(f);
                                    reuseMetadataColumns.Add(fv);
                                }
                                else
                                {
                                    fieldsToHide.Add(f);
                                }
                            }
                            else
                            {   //the copied values aren't unique in the destination location so don't use them.
                                // A non-unique copied value is not pre-filled, so the field is
                                // listed for the user to fill in.
                                fields.Add(f);
                            }
                        }
                        else
                        {
                            // Invalid values, and empty values of unique fields, leave the field
                            // to be filled in the dialog.
                            fields.Add(f);
                        }
                    }
                    else
                    {
                        // Fields with no usable copied value are listed unless they are hidden.
                        if (!f.Hidden)
                            fields.Add(f);
                        // When destination defaults are enabled, a never-reuse column's copied
                        // value is removed under both key forms and its name is remembered.
                        if (shouldMetadataColBeHidden)
                        {
                            // Never reuse columns
                            if (fmi.values.ContainsKey("ows_mv" + f.InternalName) && DMFSettings.Current.UseDestinationDefaultsOnCopyMove.Value)
                            {
                                fmi.values.Remove("ows_mv" + f.InternalName);
                                metadataColsToHide.Add("ows_mv" + f.InternalName);
                            }
                            if (fmi.values.ContainsKey(f.InternalNameReformatted) && DMFSettings.Current.UseDestinationDefaultsOnCopyMove.Value)
                            {
                                fmi.values.Remove(f.InternalNameReformatted);
                                metadataColsToHide.Add(f.InternalNameReformatted);
                            }
                        }
                    }

                }
                // The trimmed field list affects only this file's clone, so the dialog does not
                // show fields whose values were already settled.
                ct.Fields.RemoveAll(f => fieldsToHide.Contains(f));
            }
            // Remove any hidden fields to complie with UI behaviour.
            fields.RemoveAll(x => x.Hidden);
            fields.RemoveAll(x => !x.ShowInEditForm);
            // Exclude computed fields.
            fields.RemoveAll(x => x.Type == "Computed");
            // Exclude DMF custom properties.
            fields.RemoveAll(x => x.IsDmfReservedProperty);
            // Exclude calculated fields.
            fields.RemoveAll(x => x.IsCalculated);
            // Exclude Office DLC properties.
            fields.RemoveAll(x => x.InternalName == "_dlc_DocId");
            fields.RemoveAll(x => x.InternalName == "_dlc_DocIdUrl");

            // The prompter works against the destination list, using the file name, source item,
            // cloned content types, values and copied field values.
            ListsServiceClient lsc = new ListsServiceClient(destFolder.ListUrl, DestServer);
            MetadataPrompter mdPrompter = new MetadataPrompter(destFolder, lsc, SourceServer, DestServer);
            mdPrompter.FileName = fmi.fileName;
            mdPrompter.ListItem = fmi.sourceItem;
            mdPrompter.ContentTypes = contentTypes;
            mdPrompter.Values = fmi.values;
            // Blank ids are skipped, so the order holds only content types with an id.
            mdPrompter.ContentTypeOrder = destFolderDetails.ContentTypeOrder.Where(ct => !string.IsNullOrWhiteSpace(ct?.Id)).Select(ct => ct.Id).ToList();//DMF 2.80
            mdPrompter.CopiedFields = fieldValues;
            // With no content type order from the server, the file gets an error and no dialog is
            // shown.
            if (!destFolderDetails.ContentTypeOrder.Any())
            {
                fmi.error = new Exception("Content Types for folder were not retrieved. Ensure DMF Server is at least version 6.96.53");
                return;
            }
            await mdPrompter.InitializeAsync();

            // Tells the dialog how many other files follow; for example, 5 remaining gives 4.
            mdPrompter.PropertyDiscovery.FileCount = remainingFilesMetadataPrompt - 1;

            fmi.values.Add("ows_UniqueId", uniqueIdValue);

            bool retryProperties = true;
            bool promptProperties = false;
            // With the reuse setting on, the dialog appears when there are several content types
            // or any listed fields. With it off, it appears when there are listed fields or reuse
            // has not been chosen. For example, the setting on with one type and no fields skips
            // the dialog.
            if ((DMFSettings.Current.ReuseContentTypeOnCopyMove.Value && (contentTypes.Count > 1 || fields.Count > 0)) || (!DMFSettings.Current.ReuseContentTypeOnCopyMove.Value && (fields.Count > 0 || !reuseProperties)))
                promptProperties = true;
            else
                promptProperties = false;
            // The dialog is reopened for as long as a cancel is withdrawn or a duplicate unique
            // value is entered.
            while (retryProperties & promptProperties)
            {
                retryProperties = false;
                PropertyDiscoveryWindow pdw = new PropertyDiscoveryWindow(mdPrompter.PropertyDiscovery, OutlookFileType.File);
                // The progress display is hidden before the modal dialog opens.
                ProgressWorker?.HideProgressUI();
                pdw.ShowDialog();

                // When more files follow, Yes cancels this file and every later one, No cancels
                // only this file, and Cancel reopens the dialog. A single file is simply
                // cancelled.
                if (mdPrompter.IsCancelled)
                {
                    if (remainingFilesMetadataPrompt > 1)
                    {
                        System.Windows.Forms.DialogResult result = DMFMessageBox.ShowYesNoCancel(string.Format(DMFLanguageCentre.doYouWishToCancelTheRemainingXFiles(), remainingFilesMetadataPrompt - 1));
                        if (result == System.Windows.Forms.DialogResult.Yes)
                        {
                            cancelRemaining = true;
                            fmi.cancelled = true;
                            return;
                        }
                        else if (result == System.Windows.Forms.DialogResult.No)
                        {
                            fmi.cancelled = true;
                            return;
                        }
                        else
                            retryProperties = true;
                    }
                    else
                    {
                        fmi.cancelled = true;
                        return;
                    }
                }
                else
                {
                    // A unique value already given to an earlier file in the batch is rejected,
                    // and the dialog opens again.
                    foreach (FieldValue fv in mdPrompter.PropertyDiscovery.FieldValues.FindAll(f => f.Field.EnforceUniqueValues))
                    {
                        if (uniqueFieldValues.Count(x => x.Key == fv.Field.InternalName && x.Value == fv.DisplayValue) > 0)
                        {
                            DMFMessageBox.ShowMessage(DMFLanguageCentre.valueIsNotUnique($"\"{fv.Field.DisplayName}\""));
                            retryProperties = true;
                            break;
                        }
                    }
                }

            }
            // The result is rebuilt from scratch for each file.
            fmi.fieldValues = new List<FieldValue>();
            //DMF 3.39.4 Use selected Content Type from property dialog
            if (promptProperties)
            {
                // Dialog values are taken without the default content type field.
                fmi.fieldValues.AddRange(mdPrompter.PropertyDiscovery.FieldValues);
                fmi.fieldValues.RemoveAll(fv => fv.Field.Id == FilePropertiesHelper.DefaultContentType);
                // Reuse records the chosen content type name and each non-unique value, replacing
                // any earlier entry for the same internal name.
                if (mdPrompter.PropertyDiscovery.reuseProperties())
                {
                    reuseProperties = true;
                    reuseContentType = mdPrompter.PropertyDiscovery.SelectedContentType.Name;
                    foreach (RallaVik.SharePoint.Types.FieldValue fv in fmi.fieldValues)
                    {
                        if (fv.Field.EnforceUniqueValues)
                            continue;
                        FieldValue fld = reuseFields.Find(x => x.Field.InternalName == fv.Field.InternalName);
                        if (fld != null)
                            reuseFields.Remove(fld); // Remove this item before adding the updated item
                        reuseFields.Add(fv);
                    }
                    // Copied columns that were shown in the dialog are matched by FieldsName to
                    // their edited values, and those values are stored for reuse.
                    if (DMFSettings.Current.DisplayMetadataColumnsOnCopyMove.Value)
                    {
                        foreach (RallaVik.SharePoint.Types.FieldValue fv in reuseMetadataColumns)
                        {
                            // we need to use FieldsName here
                            var updatedFieldValue = fmi.fieldValues.FirstOrDefault(f => f.FieldsName == fv.FieldsName);
                            if (updatedFieldValue == null)
                                continue;
                            FieldValue fld = reuseFields.Find(x => x.Field.InternalName == fv.Field.InternalName);
                            if (fld != null)
                                reuseFields.Remove(fld); // Remove this item before adding the updated item
                            reuseFields.Add(updatedFieldValue);
                        }
                    }
                }

            }
            else
            {
                // Without a dialog, the resolved target content type is applied directly. A
                // failure is only logged, and the file carries on.
                if (targetContentType != null)
                {
                    try
                    {
                        mdPrompter.PropertyDiscovery.SelectedContentType = targetContentType;
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteError("FCMPromptHelper - Unable to set target content type." + ex.ToString());
                    }
                }
            }
            // When neither display nor use-these-values is on, copied values are used as they are.
            // With destination defaults on, the dialog's values are added for the never-reuse
            // columns.
            if (!DMFSettings.Current.DisplayMetadataColumnsOnCopyMove.Value && !DMFSettings.Current.EnableUseTheseValuesField.Value)
            {
                fmi.fieldValues.AddRange(fieldValues);
                if (DMFSettings.Current.UseDestinationDefaultsOnCopyMove.Value)
                    metadataColsToHide?.ForEach(neverReuseVal =>
                    {
                        foreach (FieldValue promptedValue in mdPrompter.PropertyDiscovery.FieldValues)
                        {
                            // Both names get an "ows_" prefix and are compared ignoring case, so
                            // "Status" matches "ows_status".
                            neverReuseVal = neverReuseVal.StartsWith("ows_") ? neverReuseVal : "ows_" + neverReuseVal;
                            string promptedName = promptedValue.FieldsName.StartsWith("ows_") ? promptedValue.FieldsName : "ows_" + promptedValue.FieldsName;
                            if (neverReuseVal.ToUpperInvariant() == promptedName.ToUpperInvariant())
                                fmi.fieldValues.Add(promptedValue);
                        }
                    });
            }
            else if ((!DMFSettings.Current.DisplayMetadataColumnsOnCopyMove.Value && DMFSettings.Current.EnableUseTheseValuesField.Value) || (DMFSettings.Current.DisplayMetadataColumnsOnCopyMove.Value && !promptProperties && reuseProperties))
            {
                foreach (FieldValue fv in reuseFields)
                {
                    var field = fieldValues.Find(x => x.Field.InternalName == fv.Field.InternalName);
                    if (field != null)
                    {
                        fieldValues.Remove(field);
                        fieldValues.Add(fv);
                    }
                }
                fmi.fieldValues.AddRange(fieldValues);
            }
            // The defaults of the reused content type come from the loaded list, not from this
            // file's clones. Otherwise the defaults of the content type selected in the dialog are
            // applied.
            if (reuseContentType != null)
            {
                List<FieldValue> defaultCTFieldValues = FieldValue.CreateForContentType(allContentTypes.Find(x => x.Name == reuseContentType));
                fmi.fieldValues.AddRange(defaultCTFieldValues);
            }
            else if (mdPrompter.PropertyDiscovery.SelectedContentType != null)
            {
                fmi.fieldValues.RemoveAll(fv => fv.Field.Id == FilePropertiesHelper.DefaultContentType);
                // ContentType that is applied isn't using the Item Content Type.
                List<FieldValue> defaultCTFieldValues = FieldValue.CreateForContentType(mdPrompter.PropertyDiscovery.SelectedContentType);
                fmi.fieldValues.AddRange(defaultCTFieldValues);
            }

            // Unique values given to this file are recorded so later files in the batch cannot
            // take them.
            foreach (RallaVik.SharePoint.Types.FieldValue fv in fmi.fieldValues)
            {
                if (fv.Field.EnforceUniqueValues && !string.IsNullOrEmpty(fv.DisplayValue))
                    uniqueFieldValues.Add(new KeyValuePair<string, string>(fv.Field.InternalName, fv.DisplayValue));
            }
        }

        /// <summary>
        /// Fetches the source item's content type from the source server and adds an empty entry
        /// for each of its fields that the item lacks. This gives people pickers and similar fields
        /// an entry to work with.
        /// </summary>
        private void addEmptySourceFields(FileCopyMover.FileMoveInfo fmi)
        {
            ListsServiceClient lsc = new ListsServiceClient(fmi.sourceFolder.ListUrl, SourceServer);
            string contentTypeId = fmi.sourceItem.ContentTypeId;
            miveRenContentType sourceCT = new miveRenContentType(lsc.GetListContentType(fmi.sourceFolder.Title, contentTypeId, fmi.sourceFolder.ParentWebURL), (RallaVik.SharePoint.Types.miveRenSite)null);
            foreach (Field f in sourceCT.Fields)
            {
                if (!fmi.sourceItem.Values.ContainsKey(f.InternalNameReformatted))
                    fmi.sourceItem.Values.Add(f.InternalNameReformatted, "");
            }
        }

        /// <summary>
        /// The first call loads the content types. Later calls only repopulate lookup values on the
        /// loaded list. Each type is then cloned, and the target is found by exact, case-sensitive
        /// name; an empty name gives no target.
        /// </summary>
        private async Task<(List<miveRenContentType> contentTypes, miveRenContentType targetContentType)> GetContentTypesAsync(string targetContentTypeName)
        {
            miveRenContentType targetCt = null;
            // DMF 2.81: don't recreate folder details if already done (done twice for each copy move - time consuming)
            if (allContentTypes == null)
                await GetAllContentTypesAsync();
            else
            {
                ContentTypeHelper ctHelper = new ContentTypeHelper(DestServer);
                ctHelper.PopulateLookupValues(allContentTypes);
            }
            List<miveRenContentType> workingContentTypes = new List<miveRenContentType>();
            foreach (miveRenContentType ct in allContentTypes)
            {
                workingContentTypes.Add(ct.Clone());
            }
            if (!String.IsNullOrEmpty(targetContentTypeName))
            {
                targetCt = workingContentTypes.Find(x => x.Name == targetContentTypeName);
            }
            return (workingContentTypes, targetCt);

        }

        /// <summary>
        /// Loads the destination's document content types through contentTypeCache, fills their
        /// lookup values and merges the folder's field defaults into each one.
        /// </summary>
        private async Task GetAllContentTypesAsync()
        {
            ListsServiceClient lsc = new ListsServiceClient(destFolder.fullFolderURL, DestServer);
            miveRenContentTypeInfoCollection contentTypesInfo = new miveRenContentTypeInfoCollection(lsc.GetListContentTypes(destFolder.Title, "", destFolder.ParentWebURL));
            ImvSpList list;
            // Uses the list XML the folder already holds, and fetches the list from the server
            // only when it has none.
            if (destFolder.GetListXml() == null)
                list = new miveRenList(lsc.GetList(destFolder.Title, destFolder.ParentWebURL), destFolder.ListUrl);
            else
                list = new miveRenList(destFolder.GetListXml(), destFolder.ListUrl);
            list.ListUrl = destFolder.ListUrl;

            //remove non Document type content types
            List<string> contentTypeIds = (from miveRenContentTypeInfo ctInfo in contentTypesInfo.Items
                                           where ctInfo.Id.StartsWith("0x0101", StringComparison.OrdinalIgnoreCase)
                                           select ctInfo.Id).ToList();
            if (contentTypeIds.Any())
            {
                allContentTypes = await contentTypeCache.GetContentTypesAsync(destFolder, contentTypeIds, destFolder.fullFolderURL, lsc.Timeout, DestServer);

            }
            else
                allContentTypes = new List<miveRenContentType>();
            ContentTypeHelper contentTypesHelper = new ContentTypeHelper(DestServer);
            contentTypesHelper.PopulateLookupValues(allContentTypes);
            // Folder defaults come from the destination list's folder details and are merged keyed
            // by display name.
            var folderProps = new DMFServiceClient(destFolder.ListUrl, DestServer).GetFolderDetails(destFolder.siteURL, list.ListUrl, list.Id, true);
            var folderDefaults = folderProps.FieldDefaults.Select(x => new KeyValuePair<string, string>(x.DisplayName, x.DefaultValue)).ToList();
            foreach (miveRenContentType ct in allContentTypes)
            {
                ct.MergeFolderDefaults(folderDefaults);
            }
        }

        /// <summary>
        /// Only in the moveDMF_DMF and copyServer modes, User and UserMulti values are removed from
        /// the current file's values. This depends on this.fmi having been set by
        /// PromptMetadataAsync.
        /// </summary>
        private void fixPersonFields(List<miveRenContentType> contentTypes)
        {
            if (moveMode == FileCopyMover.MoveModeEnum.moveDMF_DMF || moveMode == FileCopyMover.MoveModeEnum.copyServer)
            {
                foreach (miveRenContentType ct in contentTypes)
                {
                    foreach (Field f in ct.Fields.FindAll(x => x.Type == "User" || x.Type == "UserMulti"))
                    {
                        if (fmi.values.ContainsKey(f.InternalNameReformatted))
                        {
                            fmi.values.Remove(f.InternalNameReformatted);
                        }
                    }
                }
            }
        }
    }
}
