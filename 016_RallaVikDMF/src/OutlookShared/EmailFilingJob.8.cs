/*
 * Files outgoing emails held by the job while holding the static s_emailFilingSemaphore, so no
 * other holder of that semaphore runs at the same time. Items are handled one at a time, first by
 * the CE-for-PEF path and then by personal rules. Any exception is traced and ends the run.
 */
namespace RallaVik.DMF.OutlookShared
{
  using System;
  using System.Threading.Tasks;

  // --- new imports ---
  using Newtonsoft.Json;

  using RallaVik.DMF;
  using RallaVik.DMF.OutlookCore;
  using RallaVik.DMF.Utilities;
  using RallaVik.DMF.WPFExtensions;
  using System.Threading;

  // ---------------------

  /// <summary>
  /// Class to manage email filing jobs to support asynchronous email-filing runs
  /// </summary>
  public partial class EmailFilingJob
  {
    #region RunOutgoingRuleAsync

    public async Task RunOutgoingRuleAsync()
    {
      DMFUtilities.Trace.WriteInformation("RunOutgoingRulesAsync invoked.");

      try
      {
        // Semaphore to prevent the runner AND our Send interception being concurrent
        await s_emailFilingSemaphore.WaitAsync();

        // Each item's filing finishes before the next item starts.
        foreach (dynamic item in _items)
        {
          if (!HasValidItemClass(item))
            continue;

          await FileOutgoingEmailWithCEForPEFAsync(item);
          await FileOutgoingEmailWithPersonalRulesAsync(item);
        }
      }
      catch (Exception ex)
      {
        // Items after the one that failed are not filed in this run.
        DMFUtilities.Trace.WriteError($"RunOutgoingRulesAsync: {ex}");
      }
      finally
      {
        // Releasing here frees the semaphore for the next caller even when filing fails.
        s_emailFilingSemaphore.Release();
      }
    }

    #endregion

    #region Helper functions for RunOutgoingRuleAsync

    private async Task SaveEmailAsync(dynamic item, DMFOutlookCore.EmailListFileUploader emailUploader, DMFOutlookCore.EmailRulesOptions emailRulesOptions, bool isAutomaticFiling, bool showUploadDialog)
    {
      // Forwards to the longer overload, passing null as its last argument.
      await SaveEmailAsync(item, emailUploader, emailRulesOptions, isAutomaticFiling, showUploadDialog, null);
    }

    #endregion
  }
}
