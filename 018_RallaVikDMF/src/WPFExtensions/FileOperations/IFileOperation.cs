/*
 * Extends IOperation with the source and with the current file's path, size and percent complete.
 */
namespace RallaVik.DMF.WPFExtensions.FileOperations
{
    public interface IFileOperation : IOperation
    {
        string CurrentFilePath { get; }

        long CurrentFilePercent { get; }

        long CurrentFileSize { get; }

        string SourceTitle { get; }

        string SourcePath { get; }
    }
}
