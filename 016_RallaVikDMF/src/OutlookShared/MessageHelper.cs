/*
 * Finds the Outlook mail item or selection that a ribbon command or drag acts on, and hands it to
 * the send-and-save, single-save or bulk-save pipelines. GetMailItem chooses between an
 * inspector's current item and the explorer's inline response, which it can pop out into its own
 * inspector. SendAndSaveAsync and SaveAsync wrap that item in a SendAndSave object, and
 * SendAndSaveAsync first saves the item and checks its recipients. SaveSelectedAsync resolves an
 * explorer and its selection, then builds one property set per selected item. It passes these,
 * with the current folder's IDs and the predictive filing server URL, to the bulk save pipeline.
 * Settings live in CommonFunctions: they are built on first need and reused after that.
 */
using AddinExpress.MSO;
using DMFOutlookCore;
using DMFUtilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions;
using LorneLor;
using Microsoft.Office.Interop.Outlook;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows;
using Application = Microsoft.Office.Interop.Outlook.Application;
using Exception = System.Exception;
using Explorer = Microsoft.Office.Interop.Outlook.Explorer;
using MailItem = Microsoft.Office.Interop.Outlook.MailItem;
using Inspector = Microsoft.Office.Interop.Outlook.Inspector;
using Store = Microsoft.Office.Interop.Outlook.Store;
using MessageBox = System.Windows.MessageBox;
using MessageBoxImage = System.Windows.MessageBoxImage;


namespace RallaVik.DMF.OutlookShared
{
    public static class MessageHelper
    {
        /// <summary>
        /// Returns the settings already stored in CommonFunctions if there are any. Otherwise it
        /// builds them from the brand name resource, the host name and Outlook's major version, and
        /// stores them so later calls reuse them. Any exception is logged and yields null, which
        /// callers treat as a signal to stop.
        /// </summary>
        private static RallaVikSettings EnsureSettings(_Application app)
        {
            try
            {
                if (CommonFunctions.settingsInitialized()) return CommonFunctions.getSettings();

                // Keeps only the major version, so a Version of "16.0.0.1234" becomes "16".
                string appVersion = app.Version.Split('.')[0];
                RallaVikSettings settings = new RallaVikSettings(System.Windows.Application.Current.Resources["_DMF_BrandNameLong"].ToString(),
                    "Outlook", appVersion, "[DMF]/[DMFPro]/[Message]");
                CommonFunctions.saveSettings(settings);

                return settings;
            }
            catch (Exception ex)
            {
                Trace.WriteError(string.Format("EnsureSettings Error:{0}{1}", Environment.NewLine, ex));
                return null;
            }
        }

        /// <summary>
        /// In Outlook 2010 the context that is passed through from the ribbon has
        /// changed from an inspector/explorer to a Form Region object.
        /// </summary>
        public static object GetMailItem(Microsoft.Office.Interop.Outlook.Application outlookApplication, bool isInlineResponse, bool popoutInline, object ribbonContext = null)
        {
            // Inspector windows and inline replies expose the item differently, so each path has
            // its own lookup.
            if (isInlineResponse == false)
            {
                return GetInspectorItem(outlookApplication, ribbonContext);
            }
            else
            {
                return GetInlineMailItem(outlookApplication, popoutInline, ribbonContext);
            }
        }

        /// <summary>
        /// Returns CurrentItem untyped, so it can be any Outlook item type. Callers cast it with
        /// "as MailItem" and stop on null.
        /// </summary>
        public static object GetInspectorItem(Microsoft.Office.Interop.Outlook.Application outlookApp, object ribbonContext)
        {
            // Prefer the inspector the ribbon was clicked from. Falling back to
            // ActiveInspector() can return a different inspector (e.g. an open
            // recipient precheck form).
            if (ribbonContext is Inspector ribbonInspector)
            {
                return ribbonInspector.CurrentItem;
            }

            Trace.WriteWarning(string.Format("Ribbon control carries no Inspector context (context is '{0}'). Falling back to the active Inspector, which can be a different window.",
                ribbonContext?.GetType().Name ?? "null"));

            // With no application, or with ActiveInspector() returning null when no inspector is
            // open, the result is null rather than an exception.
            if (outlookApp == null) return null;

            return outlookApp.ActiveInspector()?.CurrentItem;
        }

        public static Microsoft.Office.Interop.Outlook.MailItem GetInlineMailItem(Microsoft.Office.Interop.Outlook.Application outlookApp, bool popoutInline, object ribbonContext = null)
        {
            // The ribbon context is the Explorer whose item group was clicked. Look
            // up the *active* inline response via the late-bound ActiveInlineResponse
            // property, which was the original behaviour and remains the source of
            // truth for which inline response is currently being edited.
            Explorer outlookExplorer = null;
            // True only when the explorer came from ActiveExplorer() here, so only that reference
            // is released in finally. An explorer passed in as ribbon context is left to the
            // caller.
            bool ownsExplorer = false;
            MailItem activeInlineResponse = null;
            MailItem retVal = null;

            try
            {
                outlookExplorer = ribbonContext as Explorer;

                if (outlookExplorer == null)
                {
                    outlookExplorer = outlookApp?.ActiveExplorer();
                    ownsExplorer = true;
                }

                if (outlookExplorer == null)
                {
                    Trace.WriteInformation("No Explorer available to retrieve the active inline response from.");
                    return null;
                }
                
                // Reads the property late-bound through reflection, and the "as" cast turns any
                // result that is not a MailItem into null.
                activeInlineResponse = outlookExplorer.GetType().InvokeMember("ActiveInlineResponse", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.GetProperty, null, outlookExplorer, null) as MailItem;

                // Without pop-out, the inline response itself is handed back, so the finally block
                // must not release it. This is why the release there also checks popoutInline.
                if (popoutInline == false)
                {
                    return activeInlineResponse;
                }

                // If the pop-out fails or throws, retVal stays null and the caller receives null.
                // Exceptions are only logged.
                retVal = GetMailItemFromActiveInlineResponse(activeInlineResponse);                
            }
            catch (Exception ex)
            {
                Trace.WriteError(string.Format("Exception occurred while trying to get inline mail item: {0}", ex));
            }
            finally
            {
                if (outlookExplorer != null && ownsExplorer)
                {
                    Marshal.ReleaseComObject(outlookExplorer);
                }

                // When popping out, the caller gets the inspector's CurrentItem instead, so this
                // intermediate reference can be released.
                if (activeInlineResponse != null && popoutInline)
                {
                    Marshal.ReleaseComObject(activeInlineResponse);
                }
            }

            return retVal;
        }

        private static Microsoft.Office.Interop.Outlook.MailItem GetMailItemFromActiveInlineResponse(Microsoft.Office.Interop.Outlook.MailItem activeInlineResponse)
        {
            // A missing inline response, including one that was not a MailItem, short-circuits to
            // null.
            if (activeInlineResponse == null)
            {
                return null;
            }

            Microsoft.Office.Interop.Outlook.MailItem mailItem = null;
            Microsoft.Office.Interop.Outlook.Inspector activeInlineResponseInspector = null;

            try
            {
                activeInlineResponseInspector = activeInlineResponse.GetInspector;

                if (activeInlineResponseInspector == null)
                {
                    Trace.WriteInformation("The active inline response has no Inspector. Unable to pop out the inline mail item.");
                    return null;
                }

                // Shows the inspector non-modally (false) so the reply opens in its own window,
                // then takes that window's current item as the result.
                activeInlineResponseInspector.Display(false);
                mailItem = (Microsoft.Office.Interop.Outlook.MailItem)activeInlineResponseInspector.CurrentItem;
            }
            catch (Exception ex)
            {
                Trace.WriteError("Error retrieving MailItem object from ActiveInlineResponse:\n" + ex.ToString());
            }
            finally
            {
                // Only the inspector is released; the MailItem taken from it is returned to the
                // caller and stays alive.
                if (activeInlineResponseInspector != null)
                {
                    Marshal.ReleaseComObject(activeInlineResponseInspector);
                }
            }

            return mailItem;
        }

        public static async Task SendAndSaveAsync(Application outlookApplication, bool isInlineResponse,
                IOutlookItems outlookItems, IOutlookExplorer mefExplorer)
        {
            // Passes popoutInline true, so an inline reply is moved into its own inspector before
            // it is validated and sent.
            MailItem mailItem = GetMailItem(outlookApplication, isInlineResponse, true) as MailItem;
            if (mailItem is null)
            {
                return;
            }

            // Validate saves the item even when it then rejects it for having no recipients.
            if (Validate(mailItem) == false)
            {
                return;
            }

            SendAndSave sendAndSave = new SendAndSave(outlookApplication, outlookItems, mefExplorer, mailItem);
            await sendAndSave.SendAndSaveItemAsync(false);
        }

        public static async Task SaveSelectedAsync(Application outlookApp, IRibbonControl control, System.Windows.DragEventArgs dragEventArgs,
                IOutlookItems outlookItems, IOutlookExplorer outlookExplorer)
        {
            // Prefer the explorer that owns the context Selection (control.Context).
            // Under multiple windows, GetExplorers().Item(1) is an arbitrary window,
            // which is why multi-save was operating on the wrong explorer.
            Selection selection = control?.Context as Selection;
            // Uses the explorer that owns the ribbon's Selection, so the save acts on the window
            // that was clicked.
            if (selection != null && selection.Parent is Explorer ownerExplorer)
            {
                await SaveSelectedAsync(ownerExplorer, selection, dragEventArgs, outlookItems, outlookExplorer);
                return;
            }

            // Falls back to the active explorer. If neither path yields a Selection, the method
            // returns without doing anything.
            Microsoft.Office.Interop.Outlook.Explorer explorer = outlookApp?.ActiveExplorer();
            if (explorer != null && explorer.Selection is Selection activeSelection)
            {
                await SaveSelectedAsync(explorer, activeSelection, dragEventArgs, outlookItems, outlookExplorer);
            }
        }

        /// <summary>
        /// Tries three sources in order: a Selection context owned by an Explorer, an Explorer
        /// context's Selection, then the active explorer's Selection. Returns null if all three
        /// fail.
        /// </summary>
        public static Selection GetActiveSelection(Application outlookApp, IRibbonControl control)
        {
            // Prefer the explorer that owns the context Selection (control.Context)
            // over the application-wide ActiveExplorer, which under multiple windows
            // is an arbitrary window. context can be a Selection object, or an
            // Explorer depending on the ribbon ItemsContext.
            if (control?.Context is Selection selection && selection.Parent is Explorer)
            {
                return selection;
            }

            if (control?.Context is Explorer explorer && explorer.Selection is Selection explorerSelection)
            {
                return explorerSelection;
            }

            Explorer active = outlookApp?.ActiveExplorer();
            if (active != null && active.Selection is Selection activeSelection)
            {
                return activeSelection;
            }
            return null;
        }

        private static async Task SaveSelectedAsync(
           Microsoft.Office.Interop.Outlook._Explorer explorer,
           Microsoft.Office.Interop.Outlook.Selection selection,
           System.Windows.DragEventArgs dragEventArgs,
           IOutlookItems outlookItems,            
           IOutlookExplorer outlookMefExplorer)
        {
            try
            {
                Application outlookApplication = explorer.Application;

                clsOutlookExplorer explorerCore = new clsOutlookExplorer();

                try
                {
                    // Stops silently when the selection exceeds the bulk limit. If Count itself
                    // throws, the warning is logged and the save continues without the check.
                    if (DMFUtilities.FileUtils.IsMaximumBulkFileCountExceeded(selection.Count))
                    {
                        return;
                    }
                }
                catch (Exception e)
                {
                    Trace.WriteWarning(string.Format("Checking for number of items selected in the current explorer failed. This is probably due to a file list being visible rather than a standard Outlook explorer:{0}{1}", Environment.NewLine, e));
                }

                // A null result means building the settings failed and was already logged, so the
                // bulk save is abandoned.
                RallaVikSettings settings = EnsureSettings(outlookApplication);
                if (settings is null)
                {
                    return;
                }

                // An empty brand name also aborts the save, with no message to the user.
                if (String.IsNullOrEmpty(settings.GetBrandName()))
                {
                    return;
                }

                settings.InitialiseStandardMultiSaveOptions();

                string predictiveEmailFilingServer = string.Empty;
                // The URL is captured through the callback, and stays an empty string if the
                // callback never assigns it.
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel((proxy) =>
                {
                    predictiveEmailFilingServer = proxy.GetPEFServerUrl();
                });

                List<IEmailProperties> emailProperties = new List<IEmailProperties>();
                string currentUserName = explorer.Session.CurrentUser.Name;
                // Builds one property set per selected item, of any item type, in selection order,
                // each tagged with the current user's display name.
                emailProperties.AddRange(selection.OfType<object>().Select(x => DMFOutlookCore.Utils.GetEmailProperties(x, currentUserName)));

                // The folder entry ID and store ID come from the explorer's current folder, not
                // from each item's own folder.
                outlookItems.SetEmailProperties(
                    emailProperties,
                    explorer.CurrentFolder.EntryID,
                    explorer.Application.GetNamespace("MAPI"),
                    explorer.CurrentFolder.StoreID,
                    predictiveEmailFilingServer,
                    DMFUtilities.DMFSettings.Current.PredictiveEmailFilingType.Value.ToString());

                // Hands the drag data, which may be null for ribbon saves, to the core explorer
                // before the pipeline runs.
                explorerCore.DragEventArgs = dragEventArgs;

                await explorerCore.BulkEmailSave_DMFPipeAsync(settings, outlookApplication, currentUserName, outlookItems, outlookMefExplorer);
            }
            catch (Exception e)
            {
                // Any failure in the whole bulk path is logged as a warning and swallowed, so the
                // returned task still completes normally.
                DMFUtilities.Trace.WriteWarning(e.ToString());
            }
        }

        public static async Task SaveAsync(object outlookApplication, bool isExistingItem, bool isInlineResponse, IOutlookItems outlookItems, IOutlookExplorer mefExplorer)
        {
            // The application arrives untyped; anything that is not an Outlook Application ends
            // the call quietly.
            var app = outlookApplication as Application;
            if (app is null)
            {
                return;
            }

            // Passes popoutInline false, so an inline reply is saved in place without opening a
            // separate window.
            MailItem mailItem = GetMailItem(app, isInlineResponse, false) as MailItem;
            if (mailItem == null)
            {
                return;
            }

            DMFLanguageCentre.SetLanguageForCurrentThread();

            // The using block disposes the SendAndSave object once the awaited save finishes or
            // throws.
            using (SendAndSave sendAndSave = new SendAndSave(app, outlookItems, mefExplorer, mailItem))
            {
                // An existing item is saved with the flag true; a new item uses SaveAsync's
                // default argument.
                if (isExistingItem)
                {
                    await sendAndSave.SaveAsync(true);
                }
                else
                {
                    await sendAndSave.SaveAsync();
                }
            }
        }

        private static bool Validate(Microsoft.Office.Interop.Outlook._MailItem mi)
        {
            // Saving first commits any pending edits before the recipient fields are read.
            mi.Save();
            // Fails only when To, CC and BCC are all empty and the Recipients collection has no
            // entries. In that case the user sees an information box and false is returned.
            if (string.IsNullOrEmpty(mi.To) && string.IsNullOrEmpty(mi.CC) && string.IsNullOrEmpty(mi.BCC) && mi.Recipients.Count == 0)
            {
                DMFMessageBox.ShowInformation("There must be at least one name or distribution list in the To, Cc, or Bcc box.");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns the IMailItem Type object boxed as object, not an item instance.
        /// </summary>
        public static object GetTypeOfMailItem()
        {
            return typeof(IMailItem);
        }
    }
}
