/*
 * Opens, saves and inserts PowerPoint files held in server document libraries, working through the
 * running PowerPoint instance passed to the constructor. OpenFile records two flags for each file
 * it opens, keyed by decoded URL: whether the user chose read-only and whether the file was
 * checked out to someone else. SaveFileAsync reads those flags back when a save-as that changes
 * the extension is cancelled, so it can reopen the original the same way. A save picks a location
 * from a dialog or a given path and lets metadata providers adjust or cancel it. It may then
 * prompt to discard the original's checkout, and finally saves either with property promotion or
 * by bouncing the file with its list properties. Dispose clears both dictionaries and removes the
 * assembly resolver added in the constructor.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Office.Interop.PowerPoint;

namespace RallaVik.DMF.Office
{
    using System.IO;
    using System.Reflection;
    using System.Windows;
    using System.Windows.Forms;
    using DMFUtilities;
    using RallaVik.DMF.Extensibility;
    using RallaVik.DMF.FileOperations;
    using RallaVik.DMF.ServiceProxy;
    using RallaVik.DMF.ServiceProxy.Cache;
    using RallaVik.DMF.ServiceTypes;
    using RallaVik.DMF.Types;
    using rallavik.office.utilities;
    using RallaVik.DMF.WPFExtensions;
    using RallaVik.DMF.Extensibility.Profiling;
    using RallaVik.DMF.WPFExtensions.Utilities;
    using RallaVik.DMF.WPFExtensions.Windows;
    using RallaVik.SharePoint.Types;

    /// <summary>
    /// Hidden from COM even though the assembly is loaded into PowerPoint; callers reach it through
    /// the IDmfPowerPointManager interface or directly from .NET.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public class DmfPowerPointManager : DmfManagerBase, IDmfPowerPointManager, IDisposable
    {
        #region Fields
        // Dictionaries to hold document and Readonly/Checkedout status.
        Dictionary<string, bool> isOriginalFileReadOnlyFiles = new Dictionary<string, bool>();
        /// <summary>
        /// Both dictionaries are keyed by the decoded file URL and filled only by OpenFile. The
        /// first value recorded for a URL is kept, so opening the same file again with different
        /// choices does not update it.
        /// </summary>
        Dictionary<string, bool> isOriginalFileCheckedOutToSomeoneElse = new Dictionary<string, bool>();
        /// <summary>
        /// Is readonly, so OpenFile and SaveFileAsync copy it into a local before passing it by ref
        /// to OfficeFileHelper.
        /// </summary>
        readonly Microsoft.Office.Interop.PowerPoint.Application _Application;
        #endregion

        #region Constructors
        public DmfPowerPointManager(Microsoft.Office.Interop.PowerPoint.Application application)
        {
            _Application = application;
            // The handler is removed again in Dispose; until then this instance stays referenced
            // by the app domain.
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
        }
        #endregion

        #region Properties
        public Microsoft.Office.Interop.PowerPoint.Application Application
        {
            get { return _Application; }
        }
       
        #endregion

        #region Public Methods
    
        public bool OpenFile()
        {
            // Passes no location, so the dialog opens at its default place.
            return this.OpenFile(null, false);
        }

        public bool OpenFile(System.Uri location, bool isRecentLocation = false)
        {
            // Ensures a synchronization context is in place before the WPF open dialog is created.
            WPFExtensions.DMFApplication.Current.EnsureSynchronizationContext();

            bool itemsReturned;
            string messageFilter = DMFLanguageCentre.AllxFiles("PowerPoint");
            OpenDialog dlg;
            if (location != null)
            {
                // The same extension list is used for both branches; only the starting location
                // differs.
                dlg = new OpenDialog(new List<string> { "pptx", "pptm", "potx", "potm", "ppsx", "ppsm", "ppt", "pot", "pps", "mht", "thmx", "xml", "rtf" }, messageFilter, location, isRecentLocation);
            }
            else
            {
                dlg = new OpenDialog(new List<string> { "pptx", "pptm", "potx", "potm", "ppsx", "ppsm", "ppt", "pot", "pps", "mht", "thmx", "xml", "rtf" }, messageFilter);
            }

            dlg.ShowDialog();
            // A dismissed dialog or an empty selection returns false without touching the
            // dictionaries.
            if (dlg.SelectedListItems != null && dlg.SelectedListItems.Count > 0)
            {
                // Copies the selection into a typed list before any file is opened.
                List<FileListItem> selectedItems = new List<FileListItem>();
                foreach (FileListItem item in dlg.SelectedListItems)
                {
                    selectedItems.Add(item);
                }
                foreach (FileListItem fileListItem in selectedItems)
                {
                    // Is true only when the item reports a checkout status and that checkout is
                    // not the current user's. An empty status counts as not checked out.
                    bool isCheckedOutStatus = (!string.IsNullOrEmpty(fileListItem.CheckedOutStatus) && !fileListItem.CheckedOutToMe) ? true : false;
                    // Create ReadOnly Collection.
                    if (!isOriginalFileCheckedOutToSomeoneElse.ContainsKey(DMFStringProcessing.GetDecodedUrl(fileListItem.FullFilePath)))
                    {
                        isOriginalFileCheckedOutToSomeoneElse.Add(DMFStringProcessing.GetDecodedUrl(fileListItem.FullFilePath), isCheckedOutStatus);
                    }
                    if (!isOriginalFileReadOnlyFiles.ContainsKey(DMFStringProcessing.GetDecodedUrl(fileListItem.FullFilePath)))
                    {
                        // One read-only choice from the dialog applies to every file selected in
                        // this call.
                        isOriginalFileReadOnlyFiles.Add(DMFStringProcessing.GetDecodedUrl(fileListItem.FullFilePath), dlg.ReadOnly);
                    }
                    Microsoft.Office.Interop.PowerPoint.Application application = this._Application;
                    // The open mode passed here matches the flags just recorded, so a later reopen
                    // in SaveFileAsync behaves the same.
                    LorneLor.OfficeFileHelper.PowerPoint.OpenFile(fileListItem.FullFilePath, fileListItem.SitePath, fileListItem.ListID, dlg.ReadOnly, isCheckedOutStatus, ref application);
                }
                itemsReturned = true;
            }
            else
            {
                itemsReturned = false;
            }
            // Closed only after all selected files have been handed to PowerPoint, because the
            // dialog's ReadOnly value is read inside the loop.
            dlg.Close();
            dlg = null;
            return itemsReturned;
        }

        public async Task<bool> SaveFileAsync()
        {
            // Passes no properties and no path, so the save dialog is always shown.
            return await SaveFileAsync(
                properties: null,
                path: null);
        }

        /// <param name="saveCompleteAction">Invoked after SaveComplete and DiscardCheckout operations.</param>
        public async Task<bool> SaveFileAsync(Hashtable properties, string path = null, bool suppressProfiling = false, bool isRecentLocation = false, Action<bool> saveCompleteAction = null, bool hideProperties = false)
        {
            // Needed before any dialog is shown on this thread.
            WPFExtensions.DMFApplication.Current.EnsureSynchronizationContext();

            bool ret = false;
            bool setAndExit = false;
            bool discardCheckOutComepleted = false;
            DmfPowerPointPresentation f = null;
            try
            {
                #region Validation
                // Returning here still runs the finally block, so saveCompleteAction is called
                // with false; f is still null there.
                if (_Application.Presentations.Count == 0)
                {
                    return false;
                }
                // Decides whether the save dialog is shown. When path is a valid file URL, the
                // location is built straight from it and the dialog is skipped.
                bool unSavedDocument =!SPLocation.IsValidFileUrl(path);
                #endregion

                #region Prepare dialog
                LorneLor.RallaVikSettings settings = this.GetSettings();
                settings.InitialiseStandardSaveOptions();

                LorneLor.OfficeFileHelper.PowerPoint powerpointClass = new LorneLor.OfficeFileHelper.PowerPoint();
                // Sets PowerPoint's default save location from the settings before the dialog
                // appears.
                powerpointClass.SetDefaultSaveLocation(settings, this._Application);

                f = new DmfPowerPointPresentation(this._Application.ActivePresentation);
                f.DefaultProperties = properties;
                f.HideDefaultProperties = hideProperties;

                ISPLocation location = null;
                
                DialogResult dialogResult = DialogResult.Cancel;               
                string originalPath = null;
                // The server is looked up from the authority part of path, for example the host of
                // a URL, and stays null when no path is given.
                Server server = string.IsNullOrEmpty(path) ? null : ServerCollection.Current[path.GetPathAuthority()];                
                #endregion
                // Loops only while the result is Cancel. For an already-saved document a Cancel
                // returns at the check further down, so only unsaved documents show the dialog
                // again.
                while (dialogResult == DialogResult.Cancel)
                {
                    #region Show Save dialog
                    if (unSavedDocument)
                    {
                        // Removes characters the target server blocks from the suggested name,
                        // depending on the RemoveInvalidChars setting.
                        string fileName = DMFStringProcessing.RemoveInvalidCharacters(f.Name, server, DMFSettings.Current.RemoveInvalidChars.Value);// Strip out blocked characters.
                        SaveDialog dlg = null;
                        try
                        {
                            Uri docLibraryUri;
                            // If a path was specified then we should default to this
                            if (SPLocation.IsUrl(path, out docLibraryUri))
                            {
                                // The supported types string is split on '|', so ".pptx|.pptm"
                                // becomes [".pptx", ".pptm"]. The current extension is preselected
                                // and may be locked by the LockFileFormat setting.
                                dlg = new SaveDialog(fileName, this.GetSupportedFileTypes().Split('|').ToList(), Path.GetExtension(f.FullName), DMFSettings.Current.LockFileFormat.Value, new Uri(path), isRecentLocation, server);
                            }
                            else
                            {
                                dlg = new SaveDialog(fileName, this.GetSupportedFileTypes().Split('|').ToList(), Path.GetExtension(f.FullName), DMFSettings.Current.LockFileFormat.Value, null, server);
                            }
                            dlg.ShowDialog();
                            # region Handle Cancel
                            // An empty file name means the dialog was dismissed; the finally block
                            // below still closes it.
                            if (string.IsNullOrEmpty(dlg.FileName))
                            {
                                return false;
                            }
                            #endregion
                            location = SPLocation.FromDialog(dlg);
                        }
                        finally
                        {
                            if (dlg != null)
                            {
                                dlg.Close();
                                dlg = null;
                            }
                        }
                    }
                    else
                    {
                        location = SPLocation.FromPath(path, true);
                    }

                    // Each imported metadata provider sees the pending save. Any one can set
                    // Cancel to stop the save or replace Location, which is read back below.
                    var fileSave = new OfficeFileSave(f, location);

                    var providers = ExtensibilityUtility.Import<MetadataProviders>();
                    providers.Providers.ForEach(provider =>
                    {
                        provider.OnOfficeFileSave(fileSave);
                    });
                    if (fileSave.Cancel)
                    {
                        return false;
                    }
                    location = fileSave.Location;

                    #region Save as
                    int format = 0;
                    try
                    {
                        // Maps the target file name to a PowerPoint save format. If it fails, the
                        // error is logged and shown, and the save is abandoned.
                        format = f.GetFileFormat(location.FileName);
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteError(ex.ToString());
                        DMFMessageBox.ShowError();
                        return false;
                    }
                    #endregion                    

                    #region Handle checked out status of original document
                    // We can compare string paths as this must be a server file

                    originalPath = f.File.FullName; // Store original file path because f might be disposed before remote sp operation is complete
                    // None means the discard-checkout prompt was not shown.
                    DialogResult discardCheckOutResult = DialogResult.None;

                    bool canCheckIn = false;
                    try
                    {
                        // A failure here is only traced; canCheckIn stays false and no discard
                        // prompt appears.
                        canCheckIn = f.File.CanCheckIn();
                    }
                    catch
                    {
                        Trace.WriteWarning(string.Format("Unable to get checkout status of {0}", f.FullName));
                    }

                    // The extension is trimmed and lower-cased, so "Deck.PDF" gives "pdf" and
                    // skips the prompt. Cancelling the prompt abandons the whole save.
                    if (canCheckIn && Path.GetExtension(location.FileName).Trim('.').ToLowerInvariant() != "pdf")
                    {
                        discardCheckOutResult = OfficeDiscardCheckOutPrompt.PromptToDiscardCheckOut(originalPath, location.FilePath);
                        if (discardCheckOutResult == DialogResult.Cancel)
                        {
                            return false;
                        }
                    }
                    #endregion

                    // Culture settings for the target web, passed on to both save paths.
                    var customCultureInfo = CultureInfoUtils.GetCultureInfo(location.WebUrl, location.GetServer(), true);

                    // Perform Property promotion
                    if (OfficeFile.SupportsPropertyPromotion(Path.GetExtension(location.FileName)))
                    {
                        // Formats that support property promotion are saved and checked out in one
                        // call, which also receives saveCompleteAction.
                        dialogResult = await f.SaveAsAndCheckoutAsync(location, providers, originalPath, format, suppressProfiling, location.GetServer(), location.WebUrl, customCultureInfo, saveCompleteAction);
                    }
                    else
                    {
                        // For other formats, the server list item for the current file is looked
                        // up by its full name so its properties can be carried over.
                        var itemPropertiesDictionary = new Dictionary<string, string>();
                        itemPropertiesDictionary.Add(f.FullName, string.Empty);
                        var propertiesDictionary = new Dictionary<string, string>();
                        try
                        {
                            // Only the first returned item's properties are copied. A lookup
                            // failure is only logged, and the bounce continues with an empty
                            // dictionary.
                            var miveRenListItems = ListItemCache.GetListItemsFromService(new DMFServiceClient(location.ListPath, location.GetServer()), location.ListPath, itemPropertiesDictionary, location.ListId.ToString(), server);
                            if (miveRenListItems != null)
                            {
                                foreach (var loopV in miveRenListItems.Values.FirstOrDefault().Values)
                                {
                                    propertiesDictionary.Add(loopV.Key, loopV.Value);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            DMFUtilities.Trace.WriteError(ex.ToString());
                        }

                        dialogResult = await powerpointClass.BounceFileAsync(f.File, f.ServerProperties, propertiesDictionary, location.ListPath, location.ListTitle, location.WebUrl, location.FileName, format, location.GetServer(), location.WebUrl, customCultureInfo);

                        // Marks the bounce path so the finally block calls saveCompleteAction even
                        // after a successful save.
                        discardCheckOutComepleted = true;
                    }


                    // Discards the original checkout only if the user agreed and the save was not
                    // cancelled. A false return and an exception both end in the same information
                    // message.
                    if (discardCheckOutResult == DialogResult.Yes && dialogResult != System.Windows.Forms.DialogResult.Cancel)
                    {
                        try
                        {
                            // Exception is caught if the document does not exist on server.
                            if (!OfficeDiscardCheckOutPrompt.DiscardCheckOut(originalPath))
                            {
                                DMFMessageBox.ShowInformation(DMFLanguageCentre._UnableToDiscardCheckOut(originalPath));
                            }
                        }
                        catch (Exception)
                        {
                            DMFMessageBox.ShowInformation(DMFLanguageCentre._UnableToDiscardCheckOut(originalPath));
                        }
                    }

                    // Decoded the same way as the keys written in OpenFile, so the dictionary
                    // lookups below can match.
                    string originalPathDocumentName = DMFStringProcessing.GetDecodedUrl(originalPath);

                    // For a document that already had a server path, a Cancel ends the method
                    // rather than looping back to the dialog.
                    if (!unSavedDocument && dialogResult == DialogResult.Cancel)
                    {
                        // Save Exited, N button was clicked or other exit has occured. The app should continue with the unmodified document.
                        // Yield this call back to the user to determine whether to modify the original document
                        return false;
                    }
                    else if (dialogResult == System.Windows.Forms.DialogResult.Cancel && !Path.GetExtension(originalPathDocumentName).ToLowerInvariant().Equals(Path.GetExtension(location.FileName)) && isOriginalFileReadOnlyFiles.ContainsKey(originalPathDocumentName))
                    {
                        ////More than likely the files original extension has been changed from (.pptx -> .ppt).
                        ////The logic used is based on "Save as extension changed and Cancel" is clicked.
                        ////Reread the file based on the Office open behaviour of the original file..

                        bool isCheckedOutStatus = isOriginalFileCheckedOutToSomeoneElse != null ? (isOriginalFileCheckedOutToSomeoneElse.ContainsKey(originalPathDocumentName) ? isOriginalFileCheckedOutToSomeoneElse[originalPathDocumentName] : false) : false;
                        // Reached when the save was cancelled, the extension changed (for example
                        // ".pptx" to ".ppt") and the original was opened through OpenFile. The
                        // recorded flags default to false when missing, and the active
                        // presentation is closed and reopened from originalPath with those flags.
                        bool readOnly = isOriginalFileReadOnlyFiles != null ? (isOriginalFileReadOnlyFiles.ContainsKey(originalPathDocumentName) ? isOriginalFileReadOnlyFiles[originalPathDocumentName] : false) : false;
                        this._Application.ActivePresentation.Close();  //Close the current file 
                        Microsoft.Office.Interop.PowerPoint.Application application = this._Application;
                        LorneLor.OfficeFileHelper.PowerPoint.OpenFile(originalPath, location.WebUrl, location.ListId.ToString(), readOnly, isCheckedOutStatus, ref application);
                        return false;
                    }
                    else
                    {
                        // Cleared once the original path is no longer needed.
                        originalPath = null;
                    }

                    // A Cancel here applies only to unsaved documents and goes round the loop to
                    // show the save dialog again.
                    if (dialogResult == DialogResult.Cancel)
                    {
                        // The user canceled the save or clicked No in the dialog.
                        // Continue the loop
                    }
                    else
                    {
                        // setAndExit marks success; the finally block then skips
                        // saveCompleteAction unless the bounce path set discardCheckOutComepleted.
                        ret = true;
                        setAndExit = ret;
                        return ret;
                    }
                    #endregion
                }
                return ret;
            }
            catch (Exception ex)
            {
                // Any unexpected error is logged and reported as a failed save.
                DMFUtilities.Trace.WriteError(ex);
                return false;
            }
            finally
            {
                // Called with false after every cancel or failure, and with true only after a
                // successful bounce. On a successful promotion save the action was already passed
                // to SaveAsAndCheckoutAsync.
                if (saveCompleteAction != null && (setAndExit == false || discardCheckOutComepleted))
                    saveCompleteAction(setAndExit);

                // f is null when the method returned before the presentation wrapper was created.
                f?.Dispose();
            }
        }
        public void InsertPicture()
        {
            // Need to have a file open to do this operation
            if (_Application.Presentations.Count == 0)
            {
                // Without an open presentation there is no slide or window to insert into, so the
                // user is told and nothing else happens.
                System.Windows.MessageBox.Show(DMFLanguageCentre.P171_AnOpenDocumentIsRequiredForThisOperation(), System.Windows.Application.Current.Resources["_DMF_BrandNameLong"].ToString(), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return;
            }

            // Ensures the synchronization context before the WPF insert dialog is created.
            WPFExtensions.DMFApplication.Current.EnsureSynchronizationContext();

            // Now it is time to show a dialog so the user can pick the file
            InsertDialog dlg = new InsertDialog(false);
            dlg.ShowDialog();

            try
            {
                // Take a copy of the selected items before the dialog is closed 
                List<FileListItem> selectedItems = new List<FileListItem>(dlg.SelectedListItems);
                // Read before the dialog is closed and set to null on the next lines.
                bool asLink = dlg.AsLink;
                dlg.Close();
                dlg = null;

                // Now do the actual select and paste
                if (selectedItems != null)
                {
                    TextRange textRange = null;
                    // When text is selected, links are inserted at that selection instead of in a
                    // new text box.
                    if (_Application.ActiveWindow.Selection.Type == PpSelectionType.ppSelectionText)
                    {
                        textRange = _Application.ActiveWindow.Selection.TextRange;
                    }
                    foreach (FileListItem item in selectedItems)
                    {
                        if (asLink)
                        {
                            if (textRange == null)
                            {//If not text append a textbox in the middle of the slide

                                // The text box is placed one third of the window's width and
                                // height in from its left and top edges, with a size of 200 by 50.
                                textRange = _Application.ActiveWindow.Selection.SlideRange.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, _Application.ActiveWindow.Left + (_Application.ActiveWindow.Width / 3), _Application.ActiveWindow.Top + (_Application.ActiveWindow.Height / 3), 200, 50).TextFrame.TextRange;
                            }
                            // InsertAfter returns the inserted range, so each following link is
                            // appended after the previous one.
                            textRange = textRange.InsertAfter(item.FullFilePath);
                        }
                        else
                        {
                            //create a new thread to carry out the slowest part of the operation
                            Task.Factory.StartNew(async () =>
                            {
                                // The download inserts only the current item.
                                List<FileListItem> itemToInsert = new List<FileListItem> { item };
                                // A separate downloader is created for each item, so every picture
                                // downloads on its own task.
                                ListFileDownloader lfd = new ListFileDownloader(itemToInsert.Count, true);

                                await lfd.Download(itemToInsert)
                                    .ContinueWith((t) =>
                                    {
                                        foreach (string localFilePath in t.Result)
                                        {
                                            // Each picture is embedded rather than linked, placed
                                            // at the same one-third position as the link text box,
                                            // and selected. The -1 width and height leave it at
                                            // its own size.
                                            _Application.ActiveWindow.Selection.SlideRange.Shapes.AddPicture(localFilePath, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue, _Application.ActiveWindow.Left + (_Application.ActiveWindow.Width / 3), _Application.ActiveWindow.Top + (_Application.ActiveWindow.Height / 3), -1, -1).Select(Microsoft.Office.Core.MsoTriState.msoTrue);
                                        }
                                        // Disposed only after all downloaded files have been added
                                        // to the slide.
                                        lfd.Dispose();
                                    });
                            });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are only traced as warnings; the user gets no message.
                DMFUtilities.Trace.WriteWarning("Error inserting picture. " + ex.Message);
            }
            finally
            {
                // Closes the dialog only when an exception was thrown before the normal close
                // inside the try block.
                if (dlg != null)
                {
                    dlg.Close();
                    dlg = null;
                }
            }
        }
        #endregion

        #region Hosting application abstract overrides

        protected override IntPtr GetWindowHandle()
        {
            try
            {
                // Reading the active window throws when PowerPoint has no window open; IntPtr.Zero
                // is returned in that case.
                return new IntPtr(_Application.ActiveWindow.HWND);
            }
            catch { }
            return IntPtr.Zero;
        }

        protected override string GetApplicationName()
        {
            return "PowerPoint";
        }

        protected override string GetApplicationVersion()
        {
            // Returns only the major part of PowerPoint's version string.
            return _Application.Version.GetMajorVersion();
        }

        protected override string GetSupportedFileTypes()
        {
            // The major version string goes through double to int, so "14" becomes 14.0 and then
            // 14.
            int majorVersion = Convert.ToInt32(Convert.ToDouble(_Application.Version.GetMajorVersion()));

            string supportedFileTypes = null;
            // The file check runs for every version but is only used when the major version is 12.
            bool exportPdfDllRegistered = false;

            // Check to see if the pdf dll is installed under 2007
            exportPdfDllRegistered = File.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) + "\\microsoft shared\\OFFICE12\\EXP_PDF.dll");

            // Office 2007
            if (majorVersion == 12)
            {
                // Version 12 offers PDF only when the export library exists under the common
                // program files folder.
                if (exportPdfDllRegistered)
                {
                    supportedFileTypes = ".pptx|.pptm|.potx|.potm|.ppsx|.ppsm|.ppt|.pot|.pps|.pdf";
                }
                else
                {
                    supportedFileTypes = ".pptx|.pptm|.potx|.potm|.ppsx|.ppsm|.ppt|.pot|.pps";
                }
            }
            // Office 2010 or greater
            else if (majorVersion > 12)
            {
                // Versions above 12 get the full list, including PDF and the text-based formats.
                supportedFileTypes = ".pptx|.pptm|.potx|.potm|.ppsx|.ppsm|.ppt|.pot|.pps|.pdf|.mht|.thmx|.xml|.rtf";
            }
            //Office 2003
            else
            {
                // Versions below 12 add the newer formats only when the compatibility pack reports
                // installed.
                if (DMFRegistryInterface.IsOffice2007CompatibilityInstalled())
                {
                    supportedFileTypes = ".ppt|.pot|.pps|.pptx|.potm|.ppsx|.mht|.html";
                }
                else
                {
                    supportedFileTypes = ".ppt|.pot|.pps|.mht|.html";
                }
            }
            // The returned string is '|'-separated and is split by SaveFileAsync to fill the save
            // dialog's type list.
            return supportedFileTypes;
        }
        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            // Clearing and dropping the dictionaries ends the open-state tracking used by
            // SaveFileAsync.
            if (isOriginalFileCheckedOutToSomeoneElse != null)
            {
                isOriginalFileCheckedOutToSomeoneElse.Clear();
                isOriginalFileCheckedOutToSomeoneElse = null;
            }
            if (isOriginalFileReadOnlyFiles != null)
            {
                isOriginalFileReadOnlyFiles.Clear();
                isOriginalFileReadOnlyFiles = null;
            }
            // Pairs with the subscription in the constructor.
            AppDomain.CurrentDomain.AssemblyResolve -= CurrentDomain_AssemblyResolve;
            // The protected overload is empty here and exists for subclasses to add their own
            // cleanup.
            this.Dispose(true);
        }
        Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            // All assembly resolution for the app domain is delegated to the shared helper while
            // this manager is alive.
            return AssemblyResolveHelper.Resolve(sender, args);
        }
        //Protect dispose method
        protected virtual void Dispose(bool disposing)
        {
        }

        #endregion
    }
}
