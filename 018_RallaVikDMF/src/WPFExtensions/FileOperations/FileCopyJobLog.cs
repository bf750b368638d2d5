/*
 * Holds the fields of one file copy job log event as plain settable properties: job, object and
 * correlation identifiers, source and target list item ids, a retry count and error details. It
 * has no behavior of its own.
 */
using System;

namespace RallaVik.DMF.WPFExtensions.FileOperations
{
    internal class FileCopyJobLog
    {
        public string Event { get; set; }
        public Guid JobId { get; set; }
        public string Time { get; set; }
        public int TotalRetryCount { get; set; }
        public string MigrationType { get; set; }
        public string MigrationDirection { get; set; }
        public string ObjectType { get; set; }
        public string Url { get; set; }
        public Guid Id { get; set; }
        public int SourceListItemIntId { get; set; }
        public int TargetListItemIntId { get; set; }
        public int ErrorCode { get; set; }
        public string ErrorType { get; set; }
        public string Message { get; set; }
        public Guid CorrelationId { get; set; }
    }
}
