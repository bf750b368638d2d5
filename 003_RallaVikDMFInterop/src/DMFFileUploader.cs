using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Threading.Tasks;
using DMFUtilities;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.Interop.Types;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Class for handling specialized file uploads to SharePoint.
    /// </summary>
    public class DMFFileUploader
    {
        /// <summary>
        /// Uploads a file to SharePoint and applies the specified file properties
        /// to the uploaded file location. Will throw an exception if unable to 
        /// contact SharePoint or apply the file properties.
        /// </summary>
        /// <param name="fileLocation">The RallaVik.DMF.Interop.Types.miveRenFileLocation 
        /// where the file is located.</param>
        /// <param name="fileProperties">The RallaVik.DMF.Interop.Types.miveRenFileProperties 
        /// to apply to the file.</param>
        /// <param name="localFilePath">The local file path to upload. This is paramater is not enforced in any way.</param>
        [Obsolete]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void UploadFile(miveRenFileLocation fileLocation, miveRenFileProperties fileProperties, string localFilePath)
        {
            throw new NotImplementedException("UploadFile is obsolete. Use UploadFileAsync.");
        }

        /// <summary>
        /// Uploads a group of files to SharePoint and applies the specified file
        /// properties to the uploaded file locations. Will throw an exception if unable
        /// to contact SharePoint or apply the file properties.
        /// </summary>
        /// <param name="fileLocation">The RallaVik.DMF.Interop.Types.miveRenFileLocation 
        /// where the files are located.</param>
        /// <param name="fileProperties">The RallaVik.DMF.Interop.Types.miveRenFileProperties 
        /// to apply to the files.</param>
        /// <param name="localFilePaths">An IEnumerable of file paths to upload. This is paramater is not enforced in any way.</param>
        [Obsolete]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void UploadFiles(miveRenFileLocation fileLocation, miveRenFileProperties fileProperties, IEnumerable<string> localFilePaths)
        {
            throw new NotImplementedException("UploadFiles is obsolete. Use UploadFilesAsync.");
        }

        /// <summary>
        /// Uploads a file to SharePoint and applies the specified file properties
        /// to the uploaded file location. Will throw an exception if unable to 
        /// contact SharePoint or apply the file properties.
        /// </summary>
        /// <param name="fileLocation">The RallaVik.DMF.Interop.Types.miveRenFileLocation 
        /// where the file is located.</param>
        /// <param name="fileProperties">The RallaVik.DMF.Interop.Types.miveRenFileProperties 
        /// to apply to the file.</param>
        /// <param name="localFilePath">The local file path to upload. This is paramater is not enforced in any way.</param>
        public async Task UploadFileAsync(miveRenFileLocation fileLocation, miveRenFileProperties fileProperties, string localFilePath)
        {
            // A single file is wrapped in a one-element list, so validation and upload follow the
            // same path as the batch method.
            await UploadFilesAsync(fileLocation, fileProperties, new List<string> {localFilePath});
        }

        /// <summary>
        /// Uploads a group of files to SharePoint and applies the specified file
        /// properties to the uploaded file locations. Will throw an exception if unable
        /// to contact SharePoint or apply the file properties.
        /// </summary>
        /// <param name="fileLocation">The RallaVik.DMF.Interop.Types.miveRenFileLocation 
        /// where the files are located.</param>
        /// <param name="fileProperties">The RallaVik.DMF.Interop.Types.miveRenFileProperties 
        /// to apply to the files.</param>
        /// <param name="localFilePaths">An IEnumerable of file paths to upload. This is paramater is not enforced in any way.</param>
        public async Task UploadFilesAsync(miveRenFileLocation fileLocation, miveRenFileProperties fileProperties,
            IEnumerable<string> localFilePaths)
        {
            // Null checks run before any file is enumerated. The other two arguments throw
            // ArgumentException, not ArgumentNullException.
            if (localFilePaths == null)
                throw new ArgumentNullException("localFilePaths");

            if (fileLocation == null)
                throw new ArgumentException("fileLocation");

            if (fileProperties == null)
                throw new ArgumentException("fileProperties");

            List<ListFileUploader.FileWithProperties> listFileInfos = new List<ListFileUploader.FileWithProperties>();

            // Each file gets its own property dictionary and server lookup built from the same
            // inputs. An empty path list still initializes the uploader.
            foreach (string localFilePath in localFilePaths)
            {
                listFileInfos.Add(new ListFileUploader.FileWithProperties(new FileInfo(localFilePath),
                    ConvertToDictionary(fileProperties),
                    ServerCollection.Current[DMFStringProcessing.GetPathAuthority(fileLocation.Site)]));
            }

            ListFileUploader lfu = new ListFileUploader(fileLocation.ListFullUrl, fileLocation.ListName, 
                fileLocation.Server.Path.OriginalString);

            // The uploader must be initialized before files are uploaded.
            await lfu.InitializeAsync();
            await lfu.UploadFilesAsync(listFileInfos);
        }

        /// <summary>
        /// Each property is stored under its plain name and again under an "ows_"-prefixed name.
        /// Keys ignore case, the first occurrence wins, and blank names are skipped. For example,
        /// "Title"="A" gives Title=A and ows_Title=A.
        /// </summary>
        private static Dictionary<string, string> ConvertToDictionary(miveRenFileProperties fileProperties)
        {
            var dictionary = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            foreach (var miveRenFileProperty in fileProperties)
            {
                var name = miveRenFileProperty.Name;
                var value = miveRenFileProperty.Value;
                if (string.IsNullOrWhiteSpace(name)) continue;

                if (!dictionary.ContainsKey(name))
                    dictionary.Add(name, value);
                if (!dictionary.ContainsKey("ows_" + name))
                    dictionary.Add("ows_" + name, value);
            }

            return dictionary;
        }
    }
}
