/*
 * Names message-class strings as constants, one per item kind. The values form a dotted hierarchy
 * in which a longer value often extends a shorter one, so a prefix test and an exact comparison
 * give different matches.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public static class MessageClassName
    {
        public const string JournalEntry = "IPM.Activity";
        public const string Appointment = "IPM.Appointment";
        public const string Contact = "IPM.Contact";
        public const string DistributionList = "IPM.DistList";
        public const string Document = "IPM.Document";
        public const string ExceptionItemOfRecurrenceSeries = "IPM.OLE.Class";
        /// <summary>
        /// Every value here begins with this one, so a test for the prefix "IPM" matches them all.
        /// </summary>
        public const string ItemWithUnknownForm = "IPM";
        /// <summary>
        /// This value is the prefix of InternetMailConnectReport, OutOfOfficeTemplate,
        /// EditingRuleReplyTemplate, EncryptedNote and DigitallySignedNote, so a prefix test on it
        /// matches those five too, while an exact comparison does not.
        /// </summary>
        public const string EmailMessage = "IPM.Note";
        public const string InternetMailConnectReport = "IPM.Note.IMC.Notification";
        public const string OutOfOfficeTemplate = "IPM.Note.Rules.OofTemplate.Microsoft";
        public const string PostingNoteInFolder = "IPM.Post";
        public const string CreatingNote = "IPM.StickyNote";
        public const string MessageRecallReport = "IPM.Recall.Report";
        public const string SentMessageRecall = "IPM.Outlook.Recall";
        public const string RemoteMailMessageHeader = "IPM.Remote";
        public const string EditingRuleReplyTemplate = "IPM.Note.Rules.ReplyTemplate.Microsoft";
        public const string ReportingItemStatus = "IPM.Report";
        public const string ResendingFailedMessage = "IPM.Resend";
        /// <summary>
        /// MeetingCancellation, MeetingRequest and the three response values all share the prefix
        /// "IPM.Schedule.Meeting.".
        /// </summary>
        public const string MeetingCancellation = "IPM.Schedule.Meeting.Canceled";
        public const string MeetingRequest = "IPM.Schedule.Meeting.Request";
        public const string DeclinedMeetingRequestResponse = "IPM.Schedule.Meeting.Resp.Neg";
        public const string AcceptedMeetingRequestResponse = "IPM.Schedule.Meeting.Resp.Pos";
        public const string TentativeMeetingRequestResponse = "IPM.Schedule.Meeting.Resp.Tent";
        public const string EncryptedNote = "IPM.Note.Secure";
        public const string DigitallySignedNote = "IPM.Note.Secure.Sign";
        public const string Task = "IPM.Task";
        public const string AcceptTaskRequest = "IPM.TaskRequest.Accept";
        public const string DeclineTaskRequest = "IPM.TaskRequest.Decline";
        /// <summary>
        /// AcceptTaskRequest, DeclineTaskRequest and TaskRequestUpdate each start with this value
        /// plus a dot.
        /// </summary>
        public const string TaskRequest = "IPM.TaskRequest";
        public const string TaskRequestUpdate = "IPM.TaskRequest.Update";
    }
}
