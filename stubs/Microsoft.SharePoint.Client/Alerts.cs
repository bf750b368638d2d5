// Stand-in for the CSOM alert types (SharePoint CSOM, not served here). The in-memory farm sends no mail: an alert
// added to a user is kept in the user's Alerts.
using System;
using System.Collections.Generic;

namespace Microsoft.SharePoint.Client
{
    public enum AlertFrequency
    {
        Immediate = 0,
        Daily = 1,
        Weekly = 2
    }

    [Flags]
    public enum AlertDeliveryChannel
    {
        Email = 1,
        Sms = 2
    }

    public enum AlertEventType
    {
        Add = 1,
        Modify = 2,
        Delete = 4,
        Discussion = 4080,
        All = -1
    }

    public enum AlertStatus
    {
        On = 0,
        Off = 1
    }

    public enum AlertType
    {
        Item = 0,
        List = 1,
        Custom = 2
    }

    public class AlertCreationInformation
    {
        public AlertFrequency AlertFrequency { get; set; }

        public string AlertTemplateName { get; set; }

        public DateTime AlertTime { get; set; }

        public AlertType AlertType { get; set; }

        public bool AlwaysNotify { get; set; }

        public AlertDeliveryChannel DeliveryChannels { get; set; }

        public AlertEventType EventType { get; set; }

        public string Filter { get; set; }

        public ListItem Item { get; set; }

        public List List { get; set; }

        public Dictionary<string, string> Properties { get; set; }

        public AlertStatus Status { get; set; }

        public string Title { get; set; }

        public User User { get; set; }
    }

    public class Alert : ClientObject
    {
        public Alert(ClientRuntimeContext context) : base(context)
        {
        }

        public Guid ID { get; internal set; }

        public AlertCreationInformation Information { get; internal set; }
    }

    public class AlertCollection : ClientObjectCollection<Alert>
    {
        public AlertCollection(ClientRuntimeContext context) : base(context)
        {
        }

        public Guid Add(AlertCreationInformation alertCreationInformation)
        {
            return AddItem(new Alert(Context) { ID = Guid.NewGuid(), Information = alertCreationInformation }).ID;
        }
    }
}
