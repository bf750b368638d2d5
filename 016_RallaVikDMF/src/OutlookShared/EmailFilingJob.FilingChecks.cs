/*
 * Holds the checks and lookups an email filing job uses before saving mail. It tests for failed
 * S/MIME decryption, whether PEF filing is on and fully automatic, and whether CEF rules are
 * enabled. It reads the PEF server URL over the local service channel and wraps PEF pre-processing
 * of Outlook items in a task.
 */
using System.Collections.Generic;
using System.Threading;
using Microsoft.Office.Interop.Outlook;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using AddinExpress.MSO;
using DMFOutlookCore;
using DMFUtilities;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Outlook;
using MemoryCache = System.Runtime.Caching.MemoryCache;

namespace RallaVik.DMF.OutlookShared
{
    public partial class EmailFilingJob
    {
        /// <summary>
        /// Static with a count of one, so at most one holder at a time across every EmailFilingJob
        /// instance.
        /// </summary>
        private static readonly SemaphoreSlim s_emailFilingSemaphore = new SemaphoreSlim(1,1);

        /// <summary>
        /// The &amp;&amp; chain short-circuits, so decryption is attempted only when removal is
        /// enabled and the item is encrypted.
        /// </summary>
        private static bool HasFailedToDecryptEncryptedMailItem(MailItem mailItem)
        {
            // There was an issue with decryption and we should not continue with the email saving
            return (DMFSettings.Current.RemoveSMimeEncryptionOnEmailSave.Value && EmailDecryption.IsEncrypted(mailItem) && !EmailDecryption.TryDecryptMailItem(mailItem, null));
        }

        private static string GetPEFServer()
        {
            // Returned unchanged if the channel callback never assigns it.
            var pefServer = string.Empty;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                pefServer = proxy.GetPEFServerUrl();
            });
            return pefServer;
        }

        private bool IsPEFEnabledAndSetToFullyAutomatic()
        {
            // Needs both a non-empty server URL and the FullyAutomatic level.
            return !string.IsNullOrEmpty(_pefServer.Value) &&
                    DMFSettings.Current.PredictiveEmailFilingLevel.Value == PredictiveFilingLevel.FullyAutomatic;
        }

        private static bool IsCEFEnabled()
        {
            // An enabled flag with an empty rules path still counts as disabled.
            return DMFSettings.Current.EnableCorporateFilingRules.Value &&
                    !string.IsNullOrEmpty(DMFSettings.Current.CorporateRulesFilePath.Value);
        }

        private static Task<IList<IOutlookData>> ProcessPefPreOperationsAsync(IOutlookItems outlookItems, string fieldCondition, string predictiveEmailFilingServer, string retainExistingLocation, bool isAutomaticFiling)
        {
            // ProcessEmailsAsync is handed this source to complete; the task is returned without
            // waiting on it.
            var tcs = new RemoteTaskCompletionSource<IList<IOutlookData>>();
            outlookItems.ProcessEmailsAsync(fieldCondition, predictiveEmailFilingServer, retainExistingLocation, isAutomaticFiling, tcs);
            return tcs.Task;
        }
    }
}
