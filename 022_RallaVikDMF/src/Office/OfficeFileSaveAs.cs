using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Forms;
using DMFUtilities;
using rallavik.office.utilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Saves an open Office file into a library that takes its properties from the file (property promotion):
    /// the columns are asked for (unless profiling is suppressed), written into the file, the file is saved to the
    /// library and checked out there.
    /// </summary>
    internal static class OfficeFileSaveAs
    {
        /// <summary>
        /// The save of the Word and Excel managers (the PowerPoint manager's, without its reopen of a file whose
        /// format change was cancelled): the location (Save dialog for a file not yet in SharePoint), the metadata
        /// providers, the discard of the old check-out, then a property-promoting save or bounceFileAsync.
        /// </summary>
        internal static async Task<bool> SaveFileAsync<T>(T f, string path, string supportedFileTypes, bool suppressProfiling, bool isRecentLocation,
            Action<bool> saveCompleteAction, Func<T, ISPLocation, int, CultureInfo, Task<DialogResult>> bounceFileAsync)
            where T : OfficeFile, IDmfOfficeFile
        {
            bool saved = false;
            bool bounced = false;
            try
            {
                bool unSavedDocument = !SPLocation.IsValidFileUrl(path);
                Server server = string.IsNullOrEmpty(path) ? null : ServerCollection.Current[path.GetPathAuthority()];
                var dialogResult = DialogResult.Cancel;
                while (dialogResult == DialogResult.Cancel)
                {
                    ISPLocation location;
                    if (unSavedDocument)
                    {
                        location = ShowSaveDialog(f, path, supportedFileTypes, isRecentLocation, server);
                        if (location == null)
                            return false;
                    }
                    else
                    {
                        location = SPLocation.FromPath(path, true);
                    }

                    var fileSave = new OfficeFileSave(f, location);
                    var providers = ExtensibilityUtility.Import<MetadataProviders>();
                    providers.Providers.ForEach(provider => provider.OnOfficeFileSave(fileSave));
                    if (fileSave.Cancel)
                        return false;
                    location = fileSave.Location;

                    int format = f.GetFileFormat(location.FileName);
                    string originalPath = f.FullName;
                    var discardCheckOutResult = DialogResult.None;
                    if (f.IsCheckedOut() && Path.GetExtension(location.FileName).Trim('.').ToLowerInvariant() != "pdf")
                    {
                        discardCheckOutResult = OfficeDiscardCheckOutPrompt.PromptToDiscardCheckOut(originalPath, location.FilePath);
                        if (discardCheckOutResult == DialogResult.Cancel)
                            return false;
                    }

                    var cultureInfo = CultureInfoUtils.GetCultureInfo(location.WebUrl, location.GetServer(), true);
                    if (OfficeFile.SupportsPropertyPromotion(Path.GetExtension(location.FileName)))
                    {
                        dialogResult = await SaveAsAndCheckoutAsync(f, location, providers, originalPath, format, suppressProfiling, location.GetServer(), location.WebUrl, cultureInfo, saveCompleteAction);
                    }
                    else
                    {
                        dialogResult = await bounceFileAsync(f, location, format, cultureInfo);
                        bounced = true;
                    }

                    if (discardCheckOutResult == DialogResult.Yes && dialogResult != DialogResult.Cancel && !OfficeDiscardCheckOutPrompt.DiscardCheckOut(originalPath))
                        DMFMessageBox.ShowInformation(DMFLanguageCentre._UnableToDiscardCheckOut(originalPath));

                    // A file already in SharePoint is left as it was; a new one gets the Save dialog again.
                    if (!unSavedDocument && dialogResult == DialogResult.Cancel)
                        return false;
                }
                saved = true;
                return true;
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
                return false;
            }
            finally
            {
                if (saveCompleteAction != null && (!saved || bounced))
                    saveCompleteAction(saved);
                f.Dispose();
            }
        }

        /// <summary>
        /// The Save dialog for a file not yet in SharePoint: the location picked, or null when cancelled. A method of its
        /// own, so that only this path loads the WPF dialog.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static ISPLocation ShowSaveDialog<T>(T f, string path, string supportedFileTypes, bool isRecentLocation, Server server)
            where T : OfficeFile, IDmfOfficeFile
        {
            string fileName = DMFStringProcessing.RemoveInvalidCharacters(f.Name, server, DMFSettings.Current.RemoveInvalidChars.Value);
            SaveDialog dlg = null;
            try
            {
                dlg = new SaveDialog(fileName, supportedFileTypes.Split('|').ToList(), Path.GetExtension(f.FullName), DMFSettings.Current.LockFileFormat.Value,
                    SPLocation.IsUrl(path, out var defaultLocation) ? defaultLocation : null, isRecentLocation, server);
                dlg.ShowDialog();
                return string.IsNullOrEmpty(dlg.FileName) ? null : SPLocation.FromDialog(dlg);
            }
            finally
            {
                dlg?.Close();
            }
        }

        /// <summary>The properties prompt (WPF), in a method of its own like the Save dialog.</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void ShowPropertyDiscovery(MetadataPrompter prompter) =>
            new PropertyDiscoveryWindow(prompter.PropertyDiscovery, OutlookFileType.File).ShowDialog();

        /// <summary>The content type and values chosen in the prompt's control (WPF).</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static (miveRenContentType, List<FieldValue>) PromptedValues(MetadataPrompter prompter) =>
            (prompter.PropertyDiscovery.SelectedContentType, prompter.PropertyDiscovery.FieldValues);

        internal static async Task<DialogResult> SaveAsAndCheckoutAsync<T>(T file, ISPLocation location, MetadataProviders providers, string originalPath,
            int format, bool suppressProfiling, Server server, string webUrl, CultureInfo cultureInfo, Action<bool> saveCompleteAction)
            where T : OfficeFile, IDmfOfficeFile
        {
            // The library's details and content types, as for an upload into it.
            var uploader = new ListFileUploader(location.ListPath, location.ListTitle, server);
            await uploader.InitializeAsync();
            file.CurrentList = uploader.List;

            // The caller's properties are the values the prompt starts from.
            var values = new Dictionary<string, string>();
            foreach (DictionaryEntry property in file.DefaultProperties ?? new Hashtable())
                values[Convert.ToString(property.Key)] = Convert.ToString(property.Value);

            var prompter = new MetadataPrompter(uploader.List, new ListsServiceClient(location.ListPath, server), server, server)
            {
                FileName = location.FileName,
                ContentTypes = uploader.ContentTypes.Select(ct => ct.Clone()).ToList(),
                Values = values,
            };
            if (!suppressProfiling)
            {
                await prompter.InitializeAsync();
                providers.Providers.ForEach(provider => provider.OnInitialized(prompter));
                ShowPropertyDiscovery(prompter);
                if (prompter.IsCancelled)
                    return DialogResult.Cancel;
                providers.Providers.ForEach(provider => provider.OnAfterProfiling(prompter));
            }

            var (contentType, columnValues) = suppressProfiling ? prompter.GetValuesWithoutPrompt() : PromptedValues(prompter);
            var fieldValues = columnValues.Concat(FieldValue.CreateForContentType(contentType)).ToList();
            SharePointProperties.Apply(file, Path.GetExtension(originalPath), Path.GetExtension(location.FileName), fieldValues,
                location.ListPath, contentType, server, webUrl, cultureInfo);

            file.SaveAs(location.FilePath, format);
            new DMFServiceClient(location.FilePath, server).CheckOut(location.FilePath, string.Empty, string.Empty);

            saveCompleteAction?.Invoke(true);
            return DialogResult.OK;
        }
    }
}
