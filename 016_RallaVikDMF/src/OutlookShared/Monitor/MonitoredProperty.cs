/*
 * Lists mail item properties that can be monitored, numbered from zero.
 */
namespace RallaVik.DMF.OutlookShared.Monitor
{
    public enum MonitoredProperty
    {
        ReceivedTime = 0,
        SentOn,
        CreationTime,
        MessageClass,
        Subject
    }
}
