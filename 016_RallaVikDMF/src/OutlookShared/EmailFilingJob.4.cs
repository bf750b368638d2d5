/*
 * Automatically files one Outlook item through PEF. It builds the item's properties, asks the PEF
 * pre-operations for a tagged target location, and then runs three guards: the duplicate-overwrite
 * setting, filing permission and decryption failure. Each guard marks the item as needing
 * profiling and returns. If all pass, it checks the licence, configures a non-interactive
 * uploader, processes the item's properties and saves it. Any exception is caught and logged, so
 * the returned task never faults.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Xml;
using DMFOutlookCore;
using RallaVik.DMF.ExtensibilityImplemenation.Extensions;
using RallaVik.DMF.Outlook.UserInterface.WPFComponents.Extensions;
using RallaVik.DMF.Extensibility.PEF;
using Outlook = Microsoft.Office.Interop.Outlook;
using WPFExtensions = RallaVik.DMF.Outlook.UserInterface.WPFExtensions;
using RallaVik.DMF.ServiceProxy;
using System.Threading.Tasks;

namespace RallaVik.DMF.OutlookShared
{
    public partial class EmailFilingJob
    {
        /// <summary>
        /// isIncomingEmail only chooses the field condition and rules options used later for
        /// property processing and saving.
        /// </summary>
        private async Task FileEmailWithPEFAsync(
            InProgressEmailInfoModel inProgressEmailInfo,
            dynamic item,
            bool isIncomingEmail)
        {
            const string MethodName = nameof(FileEmailWithPEFAsync);
            DMFUtilities.Trace.WriteInformation($"{MethodName}: Starting to file email with PEF. IsIncomingEmail: {isIncomingEmail}");

            try // an exception handler to stop logged exceptions from being swallowed in background threads
            {
                // The properties are built with the current session user's name.
                IEmailProperties emailProps = DMFOutlookCore.Utils.GetEmailProperties(item, this._addIn.Application.Session.CurrentUser.Name);

                List<IEmailProperties> emailsCollection = [
                    emailProps
                ];

                IOutlookItems outlookItems = this._addIn.GetOutlookItems();
                // The single-item list is applied to outlookItems, which every later step
                // receives.
                this.SetEmailProperties(outlookItems, emailsCollection);

                (string fieldCondition, EmailRulesOptions emailRulesOptions) = SetFieldConditionAndRulesOptions(isIncomingEmail, outlookItems);

                var retainExistingPEFLocation = DMFUtilities.DMFSettings.Current.RetainExistingPEFLocation.Value;
                // The setting is passed as the text "True" or "False", not as a bool.
                var retainExistingPEFLocationStringBool = retainExistingPEFLocation.ToString();

                // PEF matches on conversation ID, and automatic mode is requested.
                IList<IOutlookData> itemsWithTagList = await ProcessPefPreOperationsAsync(
                    outlookItems,
                    PredictiveEmailFilingCondition.ConversationId.ToString(),
                    this._pefServer.Value,
                    retainExistingPEFLocationStringBool,
                    isAutomaticFiling: true);

                // With no tagged location the method returns without flagging the item, so it
                // stays unfiled and unmarked.
                if (itemsWithTagList == null || !itemsWithTagList.Any())
                {
                    DMFUtilities.Trace.WriteInformation($"{MethodName}: itemsWithTagList is null or empty. Email will not be filed.");
                    return;
                }

                // Only the first tagged entry decides the target, even if several are returned.
                string listFullUrl = itemsWithTagList.First().SavedLocation;
                string savedLibraryName = itemsWithTagList.First().SavedLibraryName;
                string urlDisplayName = itemsWithTagList.First().UrlDisplayName;
                // When the entry has no web app URL, the authority of the saved location is used
                // instead.
                string WebAppUrl = String.IsNullOrEmpty(itemsWithTagList.First().WebAppUrl) ? DMFUtilities.DMFStringProcessing.GetPathAuthority(listFullUrl) : itemsWithTagList.First().WebAppUrl;
                // The server name is looked up by the authority of the saved location when
                // WebAppUrl is blank or whitespace; otherwise it is looked up by WebAppUrl.
                string WebAppName = String.IsNullOrWhiteSpace(WebAppUrl) ? DMFUtilities.ServerCollection.Current[DMFUtilities.DMFStringProcessing.GetPathAuthority(listFullUrl)] : DMFUtilities.ServerCollection.Current[WebAppUrl];
                (_, string listId, string listName) = GetListInfosFromSavePath(WebAppName, listFullUrl);

                bool? hasFilingPermissions = null;
                // A location that does not end with the list name is treated as a folder, e.g.
                // ".../Documents/Sub" with list "Documents".
                bool isFolder = !listFullUrl.EndsWith(listName, StringComparison.OrdinalIgnoreCase);

                // If the callback never assigns a value, hasFilingPermissions stays null, and the
                // check below treats null as no permission.
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(contract => hasFilingPermissions = contract.GetUserHasFilingPermissions(listFullUrl));

                // This check comes before the permission check, so the item is flagged even when
                // the user could save there.
                if (IsOverwritingOfDuplicateMessagesEnabled())
                {
                    DMFUtilities.Trace.WriteWarning($"{MethodName}: Email is not being automatically saved to {listFullUrl} as overwriting of duplicate messages is enabled.");
                    clsOutlookExplorer.AddProfilingRequiredFlag(item.Application, item, (DMFUtilities.RulesProvider)UsedFilingRule);
                    return;
                }

                if (hasFilingPermissions.GetValueOrDefault(false) == false)
                {
                    DMFUtilities.Trace.WriteInformation($"{MethodName}: No permission to save email in '{listFullUrl}'. Adding category.");
                    clsOutlookExplorer.AddProfilingRequiredFlag(item.Application, item, (DMFUtilities.RulesProvider)UsedFilingRule);
                    return;
                }

                // An encrypted item that could not be decrypted is flagged rather than uploaded.
                if (this.HasFailedToDecryptEncryptedMailItem(item))
                {
                    clsOutlookExplorer.AddProfilingRequiredFlag(item.Application, item, (DMFUtilities.RulesProvider)UsedFilingRule);
                    DMFUtilities.Trace.WriteError($"{MethodName}: Encrypted email cannot be decrypted. Aborting automatic PEF email save operation.");
                    return;
                }

                XmlDocument pefLicenceDetails = new XmlDocument();
                // The empty document is replaced by the service's cached metadata for the SKU logo
                // key.
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(contract =>
                    pefLicenceDetails = contract.GetShellCacheItem($"{DMFUtilities.DMFRegistrySettings.SkuLogoKey}_MetaData")
                );

                this._addIn.ExplorerCode.VerifyPefLicenceExpiry(outlookItems, pefLicenceDetails);

                var fileUploader = new EmailListFileUploader(Convert.ToString(listFullUrl), savedLibraryName, urlDisplayName, DMFUtilities.ServerCollection.Current[WebAppUrl]);
                // Non-interactive mode and the overridden success notification keep automatic
                // filing from prompting the user.
                fileUploader.IsInteractive = false;
                fileUploader.UsedFilingRule = (DMFUtilities.RulesProvider)UsedFilingRule;
                fileUploader.OverrideSuccessfulSaveNotification = true;

                await this.ProcessEmailPropertiesAsync(item, outlookItems, fileUploader, fieldCondition, true, true, itemsWithTagList);
                // args is set only after property processing and before the save that uses the
                // uploader.
                fileUploader.args = outlookItems;
                await this.SaveEmailAsync(item, fileUploader, emailRulesOptions, true, false);

                DMFUtilities.Trace.WriteInformation($"{MethodName}: Completed filing of email to location '{listFullUrl}'.");
            }
            catch (Exception ex)
            {
                // The whole exception, including its stack trace, is logged, and execution
                // continues past it.
                DMFUtilities.Trace.WriteError($"{MethodName}: {ex}");
            }
        }
    }
}
