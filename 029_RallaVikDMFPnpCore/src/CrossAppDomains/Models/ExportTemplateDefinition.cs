/*
 * Holds an export request: the web URL, the export directory, the files directory and a date-time
 * string, all set once by the constructor through private setters. It also holds an integer
 * handler value that stays publicly settable afterwards. The constructor copies its arguments
 * without checking them.
 */
using System;

namespace RallaVik.DMF.PnpCore.CrossAppDomains.Models
{
    // ReSharper disable once UnusedMember.Global
    public class ExportTemplateDefinition
    {
        public string FullWebUrl { get; private set; }
        public string ExportDirectory { get; private set; }
        public string ExportFilesDirectory { get; private set; }
        public string ExportDateTimeString { get; private set; }
        public Int32 HandlersToProcess { get; set; }

        public ExportTemplateDefinition(string fullWebUrl, string exportDirectory, string exportFilesDirectory, string exportDateTimeString, Int32 handlersToProcess)
        {
            FullWebUrl = fullWebUrl;
            ExportDirectory = exportDirectory;
            ExportFilesDirectory = exportFilesDirectory;
            ExportDateTimeString = exportDateTimeString;

            // This is a mapping for the new OfficeDevPnP.Core.dll
            HandlersToProcess = handlersToProcess;
        }
    }
}
