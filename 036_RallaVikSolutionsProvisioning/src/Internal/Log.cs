using System;
using System.IO;
using RallaVik.DMF.Interop;
using RallaVik.Solutions.Provisioning.Shared.Domain.Paths;

namespace RallaVik.Solutions.Provisioning.Internal
{
    /// <summary>
    /// FullLog goes to the DMF log; the temporary log is the text file the error dialog shows
    /// (FilePaths.TempLog_FilePath), emptied when a dialog starts.
    /// </summary>
    internal static class Log
    {
        internal static void FullLog(string message) => Logging.LogError(message);

        internal static void TempLog(string message)
        {
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(FilePaths.TempLog_FilePath));
                File.AppendAllText(FilePaths.TempLog_FilePath, message + Environment.NewLine);
            }
            catch (Exception ex)
            {
                FullLog(ex.ToString());
            }
        }

        internal static string ReadTempLog() => File.Exists(FilePaths.TempLog_FilePath) ? File.ReadAllText(FilePaths.TempLog_FilePath) : string.Empty;

        internal static void DeleteTempLog()
        {
            if (File.Exists(FilePaths.TempLog_FilePath))
                File.Delete(FilePaths.TempLog_FilePath);
        }
    }
}
