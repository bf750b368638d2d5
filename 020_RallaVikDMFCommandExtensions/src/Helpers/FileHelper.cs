/*
 * Handles the file work behind document commands: cleaning up local files and temp folders,
 * turning Office, e-mail, image, text, Visio and HTML files into PDF with Aspose, merging PDFs,
 * zipping files, and SharePoint lookups for existence, versions, permissions and downloads. The
 * download methods write local files that the conversion, merge and zip helpers can take as input,
 * and CreateUniqueTempDirectory and DeleteDirectory bracket that local work. No state is shared
 * between calls except that Aspose licenses are applied again on each conversion or merge. Nearly
 * every method catches its own exceptions, logs them and returns a sentinel (empty string, false,
 * zeroed info or a shorter list).
 */
using Aspose.Pdf.Facades;
using Aspose.Pdf.Text;
using RallaVik.DMF.CommandExtensions.Models;
using RallaVik.DMF.Interop;
using AuthenticationManager = RallaVik.DMF.Interop.AuthenticationManager;
using RallaVik.DMF.Interop.Utilities;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Reflection;
using System.Threading.Tasks;

namespace RallaVik.DMF.CommandExtensions.Helpers
{
    /// <summary>
    /// Stateless: every member is static and no fields are kept, so the methods can be called in
    /// any order. Callers must check the returned sentinel values, because most failures are
    /// reported only through Logging.
    /// </summary>
    internal static class FileHelper
    {
        /// <summary>
        /// Removes a directory tree depth first: subdirectories are emptied and removed before this
        /// directory's own files, and then the now-empty directory itself. Files go through
        /// DeleteFile, which leaves read-only files in place. The final Directory.Delete is not
        /// recursive, so any leftover file makes it throw, and that is logged as a warning, not
        /// rethrown. A failure inside one subdirectory is caught in its own call, so its siblings
        /// are still processed.
        /// </summary>
        internal static void DeleteDirectory(string path)
        {
            try
            {
                // Null, empty or whitespace-only paths and missing directories are a silent no-op.
                if (string.IsNullOrWhiteSpace(path))
                    return;

                if (!Directory.Exists(path))
                    return;

                foreach (string directoryPath in Directory.GetDirectories(path))
                {
                    // Recursive call for each subdirectory
                    DeleteDirectory(directoryPath);
                }

                foreach (string filePath in Directory.GetFiles(path))
                {
                    DeleteFile(filePath);
                }
            
                // Succeeds only if every file and subdirectory above was actually removed.
                Directory.Delete(path);
            }
            catch (Exception ex)
            {
                Logging.LogWarning(ex.ToString());
            }
        }

        /// <summary>
        /// Returns the full path of a new, empty directory under the temp path, or an empty string
        /// when creation fails, so callers should test for empty before using it.
        /// </summary>
        internal static string CreateUniqueTempDirectory()
        {
            try
            {
                // Loop until we can create a uniquely named temporary directory
                string uniqueTempDirectory;
                do
                {
                    // GetRandomFileName yields an 8.3-style random name, and dropping the dot
                    // gives an 11-character folder name with no extension. Existence is checked
                    // again on each round, so a clash only costs another try.
                    uniqueTempDirectory = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName().Replace(".", ""));
                }
                while (Directory.Exists(uniqueTempDirectory));

                Directory.CreateDirectory(uniqueTempDirectory);
                return uniqueTempDirectory;
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// Decides by extension alone and ignores case ("Report.DOCX" gives ".docx" and true); file
        /// content is not inspected. A null or empty path, or a name without an extension, gives
        /// false. This list must stay in step with the switch in ConvertFileToPDFAsync. PDF itself
        /// is not listed here; CanBeMergedToPDF adds it.
        /// </summary>
        internal static bool CanBeConvertedToPDF(string filePath)
        {
            if (string.IsNullOrEmpty(filePath))
                return false;

            string extension = Path.GetExtension(filePath).ToLowerInvariant();
            switch (extension)
            {
                case ".doc":
                case ".docx":
                case ".dot":
                case ".dotx":
                case ".docm":
                case ".dotm":
                case ".rtf":
                // Microsoft Excel
                case ".xls":
                case ".xlsx":
                case ".xlm":
                case ".xlsm":
                case ".xlt":
                case ".xltx":
                case ".xltm":
                // Microsoft Powerpoint
                case ".ppt":
                case ".pptx":
                case ".pot":
                case ".potx":
                case ".pptm":
                case ".potm":
                case ".pps":
                case ".ppsx":
                case ".ppsm":
                // E-mails
                case ".msg":
                case ".eml":
                // Images
                case ".bmp":
                case ".jpeg":
                case ".jpg":
                case ".tiff":
                case ".tif":
                case ".gif":
                case ".png":
                case ".ico":
                // Text files
                case ".txt":
                // Visio Drawings
                case ".vsd":
                // HTML pages
                case ".htm":
                case ".html":
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// True for anything ConvertFileToPDFAsync can turn into PDF, plus files that are already
        /// PDF, again judged by extension only.
        /// </summary>
        internal static bool CanBeMergedToPDF(string filePath)
        {
            if (CanBeConvertedToPDF(filePath))
                return true;

            if (!string.IsNullOrEmpty(filePath) && Path.GetExtension(filePath).ToLowerInvariant().Equals(".pdf"))
                return true;

            return false;
        }

        /// <summary>
        /// Converts a local file to a PDF next to it with the same base name and returns that PDF's
        /// path. It returns an empty string when the path is invalid, the extension is unsupported
        /// or any conversion step throws. The Aspose product is chosen by the lower-cased
        /// extension. Exceptions thrown inside Task.Run surface at the await and are caught by the
        /// outer catch.
        /// </summary>
        internal static async Task<string> ConvertFileToPDFAsync(string localFilePath)
        {
            try
            {
                // A missing file is rejected before any licensing or conversion work is done.
                if (string.IsNullOrEmpty(localFilePath) || !System.IO.File.Exists(localFilePath))
                {
                    Logging.LogError($"Invalid local file path: '{localFilePath}");
                    return string.Empty;
                }

                // This MUST be run asynchronously, otherwise things like Outlook emails will not convert properly
                return await Task.Run(() =>
                {
                    // Licenses are applied on every conversion. A licensing failure is only
                    // logged, and the conversion still goes ahead.
                    SetAsposeLicenses();

                    string extension = Path.GetExtension(localFilePath).ToLowerInvariant();
                    // The target is the input path with a .pdf extension, then percent-unescaped:
                    // "C:\tmp\My%20Notes.docx" becomes "C:\tmp\My Notes.pdf".
                    string tempLocalPDFFilePath = Uri.UnescapeDataString(Path.ChangeExtension(localFilePath, ".pdf"));

                    switch (extension)
                    {
                        case ".doc":
                        case ".docx":
                        case ".dot":
                        case ".dotx":
                        case ".docm":
                        case ".dotm":
                        case ".rtf":
                            new Aspose.Words.Document(localFilePath).Save(tempLocalPDFFilePath);
                            return tempLocalPDFFilePath;
                        // Microsoft Excel
                        case ".xls":
                        case ".xlsx":
                        case ".xlm":
                        case ".xlsm":
                        case ".xlt":
                        case ".xltx":
                        case ".xltm":
                            new Aspose.Cells.Workbook(localFilePath).Save(tempLocalPDFFilePath);
                            return tempLocalPDFFilePath;
                        // Microsoft Powerpoint
                        case ".ppt":
                        case ".pptx":
                        case ".pot":
                        case ".potx":
                        case ".pptm":
                        case ".potm":
                        case ".pps":
                        case ".ppsx":
                        case ".ppsm":
                            Aspose.Slides.Presentation pres = new Aspose.Slides.Presentation(localFilePath);
                            pres.Save(tempLocalPDFFilePath, Aspose.Slides.Export.SaveFormat.Pdf);
                            return tempLocalPDFFilePath;
                        case ".msg":
                        case ".eml":
                            // Outlook e-mail
                            Aspose.Email.MailMessage mailObj = Aspose.Email.MailMessage.Load(localFilePath);
                            using (var mailStream = new MemoryStream())
                            {
                                // The message is rendered as MHTML into memory and then read back
                                // by Aspose.Words as MHTML, so Words, not Email, produces the PDF
                                // layout.
                                mailObj.Save(mailStream, Aspose.Email.SaveOptions.DefaultMhtml);
                                Aspose.Words.Loading.LoadOptions loadOptions = new Aspose.Words.Loading.LoadOptions { LoadFormat = Aspose.Words.LoadFormat.Mhtml };
                                Aspose.Words.Document mailDoc = new Aspose.Words.Document(mailStream, loadOptions);
                                Aspose.Words.Saving.PdfSaveOptions pdfSaveOptions = new Aspose.Words.Saving.PdfSaveOptions();
                                mailDoc.Save(tempLocalPDFFilePath, pdfSaveOptions);
                            }

                            return tempLocalPDFFilePath;
                        // Images
                        case ".bmp":
                        case ".jpeg":
                        case ".jpg":
                        case ".tiff":
                        case ".tif":
                        case ".gif":
                        case ".png":
                        case ".ico":
                            // Builds a one-page PDF that holds the image as its only paragraph.
                            Aspose.Pdf.Document docPdf = new Aspose.Pdf.Document();
                            Aspose.Pdf.Page pagePdf = docPdf.Pages.Add();
                            using (FileStream fileStreamTemp = new FileStream(localFilePath, FileMode.Open, FileAccess.Read))
                            {
                                // The whole image is read into a byte array and handed to Aspose
                                // as a MemoryStream.
                                byte[] bytesTemp = new byte[fileStreamTemp.Length];
                                fileStreamTemp.Read(bytesTemp, 0, int.Parse(fileStreamTemp.Length.ToString()));
                                using (MemoryStream tempFileStream = new MemoryStream(bytesTemp))
                                {
                                    Aspose.Pdf.Image imageTemp = new Aspose.Pdf.Image();
                                    pagePdf.Paragraphs.Add(imageTemp);
                                    imageTemp.ImageStream = tempFileStream;
                                    // Save stays inside the using blocks, so the MemoryStream
                                    // assigned to ImageStream is still open when the document is
                                    // written.
                                    docPdf.Save(tempLocalPDFFilePath);
                                }
                            }
                            return tempLocalPDFFilePath;
                        case ".txt":
                            using (TextReader tempTextReader = new StreamReader(localFilePath))
                            {
                                Aspose.Pdf.Document docPdfTemp = new Aspose.Pdf.Document();
                                Aspose.Pdf.Page pagePdfTemp = docPdfTemp.Pages.Add();
                                // The entire text file becomes a single TextFragment on the one
                                // page that was added. StreamReader uses its default encoding
                                // detection.
                                TextFragment fragmentTemp = new TextFragment(tempTextReader.ReadToEnd());
                                pagePdfTemp.Paragraphs.Add(fragmentTemp);
                                docPdfTemp.Save(tempLocalPDFFilePath);
                            }
                            return tempLocalPDFFilePath;
                        case ".vsd":
                            Aspose.Diagram.Diagram diagram = new Aspose.Diagram.Diagram(localFilePath);
                            diagram.Save(tempLocalPDFFilePath, Aspose.Diagram.SaveFileFormat.PDF);
                            return tempLocalPDFFilePath;
                        case ".htm":
                        case ".html":
                            // HTML is parsed directly by Aspose.Pdf with default load options,
                            // unlike e-mail, which goes through Aspose.Words.
                            Aspose.Pdf.HtmlLoadOptions opts = new Aspose.Pdf.HtmlLoadOptions();
                            Aspose.Pdf.Document doc = new Aspose.Pdf.Document(localFilePath, opts);
                            doc.Save(tempLocalPDFFilePath);
                            return tempLocalPDFFilePath;
                        // .pdf is handled here even though CanBeConvertedToPDF returns false for
                        // it. The file is moved, not copied, so afterwards only the returned path
                        // should be used, not the input path.
                        case ".pdf":
                            // Rename PDF file to PDF temp file
                            System.IO.File.Move(localFilePath, tempLocalPDFFilePath);
                            return tempLocalPDFFilePath;
                        default:
                            // Unknown extensions give an empty string without logging, unlike
                            // invalid paths and exceptions.
                            return string.Empty;
                    }
                });
            }
            catch (Exception ex)
            {
                Logging.LogError($"Failed to convert file '{localFilePath}' to PDF: {ex}");
                return string.Empty;
            }
        }

        /// <summary>
        /// Concatenates the PDFs into mergeFilename in list order. It returns true when Concatenate
        /// finishes without throwing; any exception is logged and gives false. All inputs must
        /// already be PDFs, such as paths returned by ConvertFileToPDFAsync.
        /// </summary>
        internal static async Task<bool> TryMergePDFFilesAsync(List<string> pdfFilesToMerge, string mergeFilename)
        {
            // This MUST be run asynchronously, otherwise merged PDFs will be corrupt for some reason
            return await Task.Run(() =>
            {
                try
                {
                    // Any old result file is cleared first. DeleteFile never throws and leaves a
                    // read-only old file in place.
                    DeleteFile(mergeFilename);

                    // Merging needs only the PDF license, so the full SetAsposeLicenses set is
                    // skipped.
                    SetAsposePDFLicense();

                    PdfFileEditor pdfFileEditor = new PdfFileEditor();
                    pdfFileEditor.Concatenate(pdfFilesToMerge.ToArray(), mergeFilename);
                    return true;
                }
                catch (Exception ex)
                {
                    Logging.LogError($"Failed to merge PDF files into single file '{mergeFilename}':  {ex}");
                    return false;
                }
            });
        }

        /// <summary>
        /// Builds a new zip archive in which each file sits at the root under its bare file name,
        /// so folder structure is dropped ("C:\a\x.pdf" becomes entry "x.pdf"). Any failure, such
        /// as a missing input file, is logged and gives false. An archive file already created at
        /// that point is not removed.
        /// </summary>
        internal static async Task<bool> TryZipFilesAsync(IEnumerable<string> filesToZip, string zipArchiveName)
        {
            return await Task.Run(() =>
            {
                try
                {
                    // ZipArchiveMode.Create needs a fresh file, so an existing archive is deleted
                    // first.
                    DeleteFile(zipArchiveName);
                    using (var archive = ZipFile.Open(zipArchiveName, ZipArchiveMode.Create))
                    {
                        foreach (string filename in filesToZip)
                        {
                            archive.CreateEntryFromFile(filename, Path.GetFileName(filename));
                        }
                    }
                    return true;
                }
                catch (Exception ex)
                {
                    Logging.LogError($"Failed to zip files into archive '{zipArchiveName}':  {ex}");
                    return false;
                }
            });
        }

        /// <summary>
        /// Sends a HEAD request so that only headers are fetched. It returns true only for a 2xx
        /// status; any other status and any exception both give false, so false does not tell a
        /// missing file apart from an unreachable server.
        /// </summary>
        internal static async Task<bool> FileExistsAsync(string webUrl, string filePath)
        {
            try
            {
                using (HttpClient client = mvHttpClient.Create(webUrl))
                {
                    // filePath is used as the request URI exactly as passed. HttpClient resolves a
                    // relative value against the BaseAddress of the client that
                    // mvHttpClient.Create returns.
                    HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Head, filePath);
                    using (HttpResponseMessage response = await client.SendAsync(request))
                    {
                        return response.IsSuccessStatusCode;
                    }
                }
            }
            catch (Exception ex)
            {
                Logging.LogError($"Exception occurred while trying to determine whether file '{filePath}' exists: {ex}");
                return false;
            }
        }

        /// <summary>
        /// Reads the check-out state and the major and minor version of one file in a single round
        /// trip. On any failure it logs and returns "not checked out, version 0.0", which a caller
        /// cannot tell apart from real values of that kind.
        /// </summary>
        internal static async Task<FileVersionInfo> GetFileVersionInfoAsync(string webUrl, string serverRelativeFileUrl)
        { 
            try
            {
                using (ClientContext context = await AuthenticationManager.GetAuthenticatedContextAsync(webUrl))
                {
                    // When DMFUrlUtility reports support for special characters, the decoded-path
                    // API is used, so names containing characters such as '%' or '#' resolve.
                    // Otherwise the URL-based lookup is used. The permission and download methods
                    // repeat the same choice.
                    var file = DMFUrlUtility.SupportsSpecialCharactersInPath(webUrl)
                        ? context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeFileUrl))
                        : context.Web.GetFileByServerRelativeUrl(serverRelativeFileUrl);
                    // Only the three properties read below are requested. Reading any other
                    // property of file before it is loaded would throw.
                    context.Load(file, 
                        x => x.CheckOutType, 
                        x => x.MajorVersion,
                        x=> x.MinorVersion);
                    // Nothing is sent to SharePoint until ExecuteQueryAsync runs, so a missing
                    // file or missing rights surface here as an exception.
                    await context.ExecuteQueryAsync();
                    return new FileVersionInfo
                    {
                        IsCheckedOut = file.CheckOutType != CheckOutType.None,
                        MajorVersion = file.MajorVersion,
                        MinorVersion = file.MinorVersion
                    };
                }
            }
            catch (Exception ex)
            {
                Logging.LogError($"Exception occurred while trying to retrieve file version info for file '{serverRelativeFileUrl}': {ex}");
                return new FileVersionInfo
                {
                    IsCheckedOut = false,
                    MajorVersion = 0,
                    MinorVersion = 0
                };
            }
        }
        /// <summary>
        /// Returns whether the current user's effective permissions on the file's list item include
        /// the given PermissionKind. Every failure, including a file that does not exist, is logged
        /// and reported as false, so it acts as a denial.
        /// </summary>
        internal static async Task<bool> HasItemPermissionAsync(string webUrl, string serverRelativeFileUrl, PermissionKind permission)
        {
            try
            {
                using (ClientContext context = await AuthenticationManager.GetAuthenticatedContextAsync(webUrl))
                {
                    var file = DMFUrlUtility.SupportsSpecialCharactersInPath(webUrl)
                        ? context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeFileUrl))
                        : context.Web.GetFileByServerRelativeUrl(serverRelativeFileUrl);
                    var item = file.ListItemAllFields;
                    // EffectiveBasePermissions is requested on its own because a default load of
                    // the item does not include it. Both requests are fetched by the single
                    // ExecuteQueryAsync.
                    context.Load(item);
                    context.Load(item, i => i.EffectiveBasePermissions);
                    await context.ExecuteQueryAsync();
                    return item.EffectiveBasePermissions.Has(permission);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return false;
            }
        }

        /// <summary>
        /// The same check as HasItemPermissionAsync, but for a folder, read through the list item
        /// behind it.
        /// </summary>
        internal static async Task<bool> HasFolderPermissionAsync(string webUrl, string serverRelativeFolderUrl, PermissionKind permission)
        {
            try
            {
                using (ClientContext context = await AuthenticationManager.GetAuthenticatedContextAsync(webUrl))
                {
                    var folder = DMFUrlUtility.SupportsSpecialCharactersInPath(webUrl)
                        ? context.Web.GetFolderByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeFolderUrl))
                        : context.Web.GetFolderByServerRelativeUrl(serverRelativeFolderUrl);
                    var item = folder.ListItemAllFields;
                    context.Load(folder);
                    context.Load(item, i => i.EffectiveBasePermissions);
                    await context.ExecuteQueryAsync();
                    return item.EffectiveBasePermissions.Has(permission);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return false;
            }
        }

        /// <summary>
        /// Checks permissions at list level and looks the library up by its title rather than its
        /// URL. An unknown title throws and is reported as false.
        /// </summary>
        internal static async Task<bool> HasLibraryPermissionAsync(string webUrl, string libraryTitle, PermissionKind permission)
        {
            try
            {
                using (ClientContext context = await AuthenticationManager.GetAuthenticatedContextAsync(webUrl))
                {
                    var list = context.Web.Lists.GetByTitle(libraryTitle);
                    context.Load(list, l => l.EffectiveBasePermissions);
                    await context.ExecuteQueryAsync();
                    return list.EffectiveBasePermissions.Has(permission);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return false;
            }
        }

        /// <summary>
        /// Downloads each SharePoint file into downloadDirectory under a name that does not clash
        /// with existing files, and returns the local paths that succeeded, in input order. One
        /// authenticated context serves all files; if getting it fails, the exception is not caught
        /// here. A failure on one file is logged and that file is left out, so callers can compare
        /// the result count with the input count.
        /// </summary>
        internal static async Task<IList<string>> DownloadFilesFromSharePointAsync(string webUrl, IList<string> fullFilePaths, string downloadDirectory)
        {
            List<string> downloadedFilePaths = new List<string>();
            using (ClientContext context = await AuthenticationManager.GetAuthenticatedContextAsync(webUrl))
            {
                foreach (string fullFilePath in fullFilePaths)
                {
                    try
                    {
                        string serverRelativeUrl = DMFUrlUtility.GetServerRelativeUrl(fullFilePath);
                        // Uniqueness is checked against files already on disk, and files are
                        // written one at a time, so two inputs with the same name come out as
                        // "x.pdf" and "x (1).pdf". GenerateUniqueFilename returns a full path;
                        // combining it again with the same rooted directory leaves it unchanged.
                        string uniqueDestinationFileName = GenerateUniqueFilename(Path.GetFileName(fullFilePath), downloadDirectory);
                        string destinationFilePath = Path.Combine(downloadDirectory, uniqueDestinationFileName);

                        // Get file properties
                        Microsoft.SharePoint.Client.File file = DMFUrlUtility.SupportsSpecialCharactersInPath(webUrl)
                            ? context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeUrl))
                            : context.Web.GetFileByServerRelativeUrl(serverRelativeUrl);
                        // OpenBinaryStream only queues the request. fileStream.Value is filled in
                        // by the ExecuteQueryAsync below and must not be read before it.
                        ClientResult<Stream> fileStream = file.OpenBinaryStream();
                        context.Load(file);
                        await context.ExecuteQueryAsync();

                        // Save file
                        using (FileStream localStream = System.IO.File.Create(destinationFilePath))
                        {
                            await fileStream.Value.CopyToAsync(localStream);
                        }

                        downloadedFilePaths.Add(destinationFilePath);
                    }
                    catch (Exception ex)
                    {
                        Logging.LogError($"Exception occurred while trying to download file '{fullFilePath}' to local directory '{downloadDirectory}': {ex}");
                    }
                }
            };

            return downloadedFilePaths;
        }

        /// <summary>
        /// Works like DownloadFilesFromSharePointAsync, but each local name comes from the item's
        /// stored original file name when there is one. No uniqueness check is made and File.Create
        /// truncates an existing file, so two inputs that resolve to the same name keep only the
        /// later content while both paths appear in the result.
        /// </summary>
        internal static async Task<IList<string>> DownloadFilesWithOriginalFileNamesFromSharePointAsync(string webUrl, IList<string> fullFilePaths, string downloadDirectory)
        {
            List<string> downloadedFilePaths = new List<string>();
            using (ClientContext context = await AuthenticationManager.GetAuthenticatedContextAsync(webUrl))
            {
                foreach (string fullFilePath in fullFilePaths)
                {
                    try
                    {
                        string serverRelativeUrl = DMFUrlUtility.GetServerRelativeUrl(fullFilePath);

                        // Get file properties
                        Microsoft.SharePoint.Client.File file = DMFUrlUtility.SupportsSpecialCharactersInPath(webUrl)
                            ? context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeUrl))
                            : context.Web.GetFileByServerRelativeUrl(serverRelativeUrl);
                        ClientResult<Stream> fileStream = file.OpenBinaryStream();
                        // ListItemAllFields must be loaded here because
                        // GetDestinationFilePathWithOriginalFileName reads its FieldValues.
                        context.Load(file, f => f.ListItemAllFields);
                        await context.ExecuteQueryAsync();

                        string destinationFilePath = GetDestinationFilePathWithOriginalFileName(downloadDirectory, fullFilePath, file);

                        // Save file
                        using (FileStream localStream = System.IO.File.Create(destinationFilePath))
                        {
                            await fileStream.Value.CopyToAsync(localStream);
                        }

                        downloadedFilePaths.Add(destinationFilePath);
                    }
                    catch (Exception ex)
                    {
                        Logging.LogError($"Exception occurred while trying to download file '{fullFilePath}' to local directory '{downloadDirectory}': {ex}");
                    }
                }
            };

            return downloadedFilePaths;
        }

        /// <summary>
        /// Deletes a file if it exists and is writable. A null or missing path is a silent no-op, a
        /// read-only file is kept without logging, and other failures are logged. It never throws,
        /// and callers cannot tell from it whether the file is gone.
        /// </summary>
        internal static void DeleteFile(string filePath)
        {
            try
            {
                if (!System.IO.File.Exists(filePath))
                    return;

                FileInfo fileInfo = new FileInfo(filePath);
                if (!fileInfo.IsReadOnly)
                    System.IO.File.Delete(filePath);
            }
            catch (Exception ex)
            {
                Logging.LogError($"Failed to delete file '{filePath}': {ex}");
            }
        }

        /// <summary>
        /// Moves oldFilePath to newFilePath, deleting an existing target first because File.Move
        /// will not overwrite. If the target is read-only, DeleteFile keeps it, Move throws and the
        /// error is logged. Nothing is returned, so success is visible only on disk.
        /// </summary>
        internal static void RenameFile(string oldFilePath, string newFilePath)
        {
            try
            {
                if (!System.IO.File.Exists(oldFilePath))
                {
                    Logging.LogError($"Failed to rename file '{oldFilePath}' as it does not exist.");
                    return;
                }

                FileHelper.DeleteFile(newFilePath);
                System.IO.File.Move(oldFilePath, newFilePath);
            }
            catch (Exception ex)
            {
                Logging.LogError($"Failed to rename file '{oldFilePath}' to '{newFilePath}': {ex}");
            }
        }

        /// <summary>
        /// Applies the embedded license resource to each Aspose product that ConvertFileToPDFAsync
        /// uses, then to the PDF product. The calls share one try block, so an exception from one
        /// product skips the licenses after it; the exception is logged, not rethrown. Each call
        /// opens its own manifest resource stream.
        /// </summary>
        private static void SetAsposeLicenses()
        {
            try
            {
                new Aspose.Words.License().SetLicense(Assembly.GetExecutingAssembly().GetManifestResourceStream("RallaVik.DMF.CommandExtensions.Aspose.Total.lic"));
                new Aspose.Cells.License().SetLicense(Assembly.GetExecutingAssembly().GetManifestResourceStream("RallaVik.DMF.CommandExtensions.Aspose.Total.lic"));
                new Aspose.Slides.License().SetLicense(Assembly.GetExecutingAssembly().GetManifestResourceStream("RallaVik.DMF.CommandExtensions.Aspose.Total.lic"));
                new Aspose.Email.License().SetLicense(Assembly.GetExecutingAssembly().GetManifestResourceStream("RallaVik.DMF.CommandExtensions.Aspose.Total.lic"));
                new Aspose.Diagram.License().SetLicense(Assembly.GetExecutingAssembly().GetManifestResourceStream("RallaVik.DMF.CommandExtensions.Aspose.Total.lic"));
                SetAsposePDFLicense();
            }
            catch (Exception ex)
            {
                Logging.LogError($"Failed to set Aspose licenses: {ex}");
            }
        }

        /// <summary>
        /// Kept separate so that merging can license Aspose.Pdf without the other products. Errors
        /// are only logged.
        /// </summary>
        private static void SetAsposePDFLicense()
        {
            try
            {
                new Aspose.Pdf.License().SetLicense(Assembly.GetExecutingAssembly().GetManifestResourceStream("RallaVik.DMF.CommandExtensions.Aspose.Total.lic"));
            }
            catch (Exception ex)
            {
                Logging.LogError($"Failed to set Aspose PDF license: {ex}");
            }
        }

        /// <summary>
        /// Chooses the local path for a downloaded file from its list item fields. Example: a
        /// stored value "Q3%20Summary" with the upload name "abc.docx" is unescaped to "Q3
        /// Summary", has no extension, and so becomes "Q3 Summary.docx" in downloadDirectory.
        /// Without a usable stored value, the last segment of fullFilePath is used as it stands,
        /// without unescaping.
        /// </summary>
        private static string GetDestinationFilePathWithOriginalFileName(string downloadDirectory, string fullFilePath, Microsoft.SharePoint.Client.File file)
        {
            string uploadDocumentFileName = Path.GetFileName(fullFilePath);

            // For legacy reasons, we need to query the Original_x0020_FileName field regardless of whether it is
            // in the mv or in the unprefixed namespace.
            object originalFileNameFieldValue;
            // The unprefixed field name is tried first, and the prefixed one only when the first
            // is absent. A value that is present but null or empty falls back to the upload name.
            bool hasOriginalFileNameField = file.ListItemAllFields.FieldValues.TryGetValue("Original_x0020_FileName", out originalFileNameFieldValue)
                || file.ListItemAllFields.FieldValues.TryGetValue("mvOriginal_x0020_FileName", out originalFileNameFieldValue);
            string fileNameFieldValue = originalFileNameFieldValue?.ToString();

            string destinationFilePath;
            if (!hasOriginalFileNameField || string.IsNullOrEmpty(fileNameFieldValue))
            {
                destinationFilePath = Path.Combine(downloadDirectory, uploadDocumentFileName);
            }
            else
            {
                // GetFileName drops any folder segments in the stored value and keeps only the
                // last name.
                string fileName = Path.GetFileName(Uri.UnescapeDataString(fileNameFieldValue));
                if (!Path.HasExtension(fileName))
                {
                    destinationFilePath = Path.Combine(downloadDirectory, fileName + Path.GetExtension(uploadDocumentFileName));
                }
                else
                {
                    destinationFilePath = Path.Combine(downloadDirectory, fileName);
                }
            }

            return destinationFilePath;
        }

        /// <summary>
        /// Returns a full path in tempDirectory for a file that does not yet exist. It tries the
        /// plain name first, then " (1)", " (2)" and so on before the extension. Each recursion
        /// strips the previous counter suffix before adding the next: with "a.txt" and "a (1).txt"
        /// present, counter 1 gives "a (1).txt", which exists, and counter 2 removes " (1)" and
        /// yields "a (2).txt". Recursion depth grows with the number of existing copies.
        /// </summary>
        private static string GenerateUniqueFilename(string fileName, string tempDirectory, int counter = 0)
        {
            // Percent-escapes are decoded and any folder part is removed, so "My%20File.pdf" is
            // checked as "My File.pdf".
            fileName = Path.GetFileName(Uri.UnescapeDataString(fileName));
            string filePath;
            if (counter == 0)
            {
                filePath = Path.Combine(tempDirectory, fileName);
            }
            else
            {
                string extension = Path.GetExtension(fileName);
                // GetExtension returns an empty string for a name without an extension, so the old
                // suffix is still matched and removed in that case.
                fileName = fileName.Replace($" ({counter - 1}){extension}", extension ?? "");
                string fileNameWithoutExtension = Path.GetFileNameWithoutExtension(fileName);
                filePath = Path.Combine(tempDirectory, $"{fileNameWithoutExtension} ({counter}){extension}");
            }
            if (System.IO.File.Exists(filePath))
            {
                counter++;
                filePath = GenerateUniqueFilename(Path.GetFileName(filePath), tempDirectory, counter);
            }
            return filePath;
        }
    }
}
