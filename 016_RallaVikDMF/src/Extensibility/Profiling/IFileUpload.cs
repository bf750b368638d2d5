/*
 * Declares a contract that exposes the destination path of an uploaded file.
 */
namespace RallaVik.DMF.Extensibility.Profiling
{
    public interface IFileUpload
    {
        string DestinationFilePath { get; set; }
    }
}
