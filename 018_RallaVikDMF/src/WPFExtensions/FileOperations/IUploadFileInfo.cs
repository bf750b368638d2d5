/*
 * Describes one file queued for upload to a list. It holds the local file and name, the
 * destination list and container path, and metadata as values, field values and XML. It also
 * carries duplicate-check results and locations, permissions, and the error or cancel reason of
 * the attempt. ShouldSkipUploadAsync receives the uploader to decide whether the file is skipped,
 * and ProcessFile takes a temporary file path.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Threading.Tasks;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.WPFExtensions.FileOperations;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.SharePoint.WebServices.DMF.EDLS;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.FileOperations
{
    /// <summary>
    /// Inherits IDisposable, so whoever creates an instance must dispose it once the upload
    /// finishes or is cancelled.
    /// </summary>
    public interface IUploadFileInfo : RallaVik.DMF.Extensibility.Profiling.IFileUpload, IDisposable
    {        
        /// <summary>
        /// Has three states: null leaves the question open, which is distinct from a known false.
        /// </summary>
        Nullable<bool> FileExists { get; set; }
        object arg { get; set; }
        DMFUtilities.CancelReasons CancelReason { get; set; }
        CheckInDialogResult checkInDialogResult { get; set; }
        string ListPath { get; set; }
        string RelativeContainerPath { get; set; }

        string fileName { get; set; }
        string FileExtension { get; }
        string destinationFilePath { get; }

        DMFUtilities.FileDuplicates DestinationHashDuplicates { get; set; }
        DMFUtilities.IDDuplicates DestinationIDDuplicates { get; set; }

        ListFileUploader.DuplicateCheckValues duplicateCheckValues { get; set; }
        List<DMFUtilities.DuplicateLocation> DuplicateLocations { get; set; }
        PrincipalPermissionCollection EdlsPermissions { get; set; }
        string ErrorCode { get; set; }
        Exception Error { get; set; }
        bool FailedToDecrypt { get; set; }

        bool IsAutomaticFiling { get; set; }

        FileInfo localFile { get; set; }
        bool metadataComplete { get; set; }

        bool SearchDuplicate { get; set; }

        XmlNode updateXml { get; set; }

        Dictionary<string,string> values { get; set; }

        List<FieldValue> fieldValues { get; set; }

        miveRenListItem listItem { get; set; }

        void ProcessFile(string tempFilePath);

        Task<bool> ShouldSkipUploadAsync(ListFileUploader lfu);
    }
}
