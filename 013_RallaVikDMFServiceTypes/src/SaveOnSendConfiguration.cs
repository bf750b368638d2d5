/*
 * Lists Outlook message classes, such as IPM.Note or IPM.Task, each with a flag saying whether it
 * is selected, and supplies a default selection. Both members are data members, so a configuration
 * list can be passed or stored through a data contract serializer.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes
{
    [DataContract]
    public class SaveOnSendConfiguration
    {
        /// <summary>
        /// A message class name as Outlook writes it: dot-separated, running from the general IPM
        /// root toward more specific kinds, for example IPM.Note.Secure.Sign.
        /// </summary>
        [DataMember]
        public string MessageClassName { get; set; }

        /// <summary>
        /// True when messages of this class are chosen; in the defaults, only four classes start
        /// false.
        /// </summary>
        [DataMember]
        public bool IsSelected { get; set; }

        /// <summary>
        /// Returns a new list of 30 entries on each call, so callers can change flags without
        /// affecting later defaults. All entries are selected except the meeting cancellation and
        /// the three meeting responses (positive, negative and tentative); the meeting request
        /// itself stays selected. The bare IPM class is included as its own entry alongside its
        /// more specific forms.
        /// </summary>
        public static IList<SaveOnSendConfiguration> GetDefaultConfiguration()
        {
            return new List<SaveOnSendConfiguration>
            {
                new SaveOnSendConfiguration {MessageClassName = "IPM.Activity", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Appointment", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Contact", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.DistList", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Document", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.OLE.Class", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Note", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Note.IMC.Notification", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Note.Rules.OofTemplate.Microsoft", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Post", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.StickyNote", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Recall.Report", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Outlook.Recall", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Remote", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Note.Rules.ReplyTemplate.Microsoft", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Resend", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Report", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Schedule.Meeting.Canceled", IsSelected = false},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Schedule.Meeting.Request", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Schedule.Meeting.Resp.Pos", IsSelected = false},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Schedule.Meeting.Resp.Neg", IsSelected = false},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Schedule.Meeting.Resp.Tent", IsSelected = false},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Note.Secure", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Note.Secure.Sign", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.Task", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.TaskRequest", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.TaskRequest.Update", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.TaskRequest.Accept", IsSelected = true},
                new SaveOnSendConfiguration {MessageClassName = "IPM.TaskRequest.Decline", IsSelected = true}
            };
        }
    }
}
