using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Email
{
    /// <summary>
    /// One email of an email upload.
    /// </summary>
    [ComVisible(true)]
    public interface IEmailUpload
    {
        string DestinationPath { get; set; }
        string FileExtension { get; set; }
        string FileName { get; set; }
        string OutlookEntryId { get; set; }
        string OutlookStoreId { get; set; }
        bool Success { get; set; }
        bool Cancelled { get; set; }
    }
}
