/*
 * Carries a FileProgressNotification, unchanged, from a service progress callback to the
 * ProgressPercentUpdated handlers of DMFServiceEvents.
 */
using System;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.ServiceProxy
{
    public class ProgressPercentUpdatedEventArgs : EventArgs
    {
        public FileProgressNotification ProgressNotification { get; }

        public ProgressPercentUpdatedEventArgs(FileProgressNotification progressNotification)
        {
            this.ProgressNotification = progressNotification;
        }
    }
}
