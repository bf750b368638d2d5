/*
 * Tracks one file operation's progress from the service's progress events, keeping the percent
 * only from notifications carrying its own random OperationId. The constructor subscribes the
 * handler, so Dispose must be called to detach it; otherwise the event source keeps referencing
 * the instance.
 */
using System;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.WPFExtensions.FileOperations;

public class FileOperation : Operation, IFileOperation
{
    public FileOperation()
    {
        ServiceEvents.DMFService.ProgressPercentUpdated += OnProgressPercentUpdated;
        OperationId = Guid.NewGuid();
    }

    public Guid OperationId { get; }
    public string CurrentFilePath { get; set; }
    public long CurrentFilePercent { get; set; }
    public long CurrentFileSize { get; set; }
    public string SourcePath { get; set; }
    public string SourceTitle { get; set; }

    private void OnProgressPercentUpdated(object sender, ProgressPercentUpdatedEventArgs e)
    {
        // Every operation listens to the same event, so notifications without a payload or for
        // another id are ignored.
        if (e.ProgressNotification == null || OperationId != e.ProgressNotification.id) return;

        CurrentFilePercent = e.ProgressNotification.Percent;
    }

    protected virtual void Dispose(bool disposing)
    {
        if (disposing)
        {
            ServiceEvents.DMFService.ProgressPercentUpdated -= OnProgressPercentUpdated;
        }
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }
}
