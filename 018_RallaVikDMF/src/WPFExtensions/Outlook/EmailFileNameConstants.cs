using System;

namespace RallaVik.DMF.WPFExtensions.Outlook
{
    /// <summary>
    /// Provides constants to be used when specifying an email file name format.  
    /// </summary>
    public static class EmailFileNameConstants
    {
        /// <summary>
        /// The local date and time the message was sent.
        /// </summary>
        public const string SentOn = "[SentOn]";

        /// <summary>
        /// The local date and time, down to millisecond precision, that the message was sent.
        /// </summary>
        public const string SentOnToMillisecond = "[SentOnToMillisecond]";

        /// <summary>
        /// The local date and time that the message was sent in binary format.
        /// </summary>
        public const string SentOnAsDbl = "[SentOnAsDbl]";

        /// <summary>
        /// The local date and time that the message was sent in hexadecimal format.
        /// </summary>
        public const string SentOnAsHex = "[SentOnAsHex]";

        /// <summary>
        /// The Universal Temporal Coordinated (UTC) date and time that the message was sent.
        /// </summary>
        public const string SentOnAsGMT = "[SentOnAsGMT]";

        /// <summary>
        /// The Universal Temporal Coordinated (UTC) date and time that the message was sent in hexadecimal format.
        /// </summary>
        public const string SentOnAsGMTHex = "[SentOnAsGMTHex]";

        /// <summary>
        /// The Universal Temporal Coordinated (UTC) date and time that the message was sent in binary format.
        /// </summary>
        public const string SentOnAsGMTDbl = "[SentOnAsGMTDbl]";

        /// <summary>
        /// Every token from here on starts with SentOnIdentifier "[SentOn", as do
        /// SentOnBehalfOfName and SentOnBehalfOfNameAsHex. A prefix test alone matches all of them,
        /// so longer tokens have to be told apart by their full text. The spaces inside tokens are
        /// literal and must match exactly.
        /// </summary>
        public const string SentOnYYMMDDDashNoTime = "[SentOn_YY-MM-DD_NoTime]";

        public const string SentOnYYMMDDSpaceNoTime = "[SentOn_YY MM DD_NoTime]";

        public const string SentOnYYYYMMDDDashNoTime = "[SentOn_YYYY-MM-DD_NoTime]";

        public const string SentOnYYYYMMDDSpaceNoTime = "[SentOn_YYYY MM DD_NoTime]";

        /// <summary>
        /// The WithTime variants add the send time to the date. The NoTime variants give the date
        /// only.
        /// </summary>
        public const string SentOnYYMMDDDashWithTime = "[SentOn_YY-MM-DD_WithTime]";

        public const string SentOnYYMMDDSpaceWithTime = "[SentOn_YY MM DD_WithTime]";

        public const string SentOnYYYYMMDDDashWithTime = "[SentOn_YYYY-MM-DD_WithTime]";

        public const string SentOnYYYYMMDDSpaceWithTime = "[SentOn_YYYY MM DD_WithTime]";

        /// <summary>
        /// These use the UTC send time, so the date can differ from the local one. A message sent
        /// at 00:30 on 22 Mar at UTC+1 is 23:30 on 21 Mar in UTC.
        /// </summary>
        public const string SentOnAsGMTYYMMDDDashNoTime = "[SentOnAsGMT_YY-MM-DD_NoTime]";

        public const string SentOnAsGMTYYMMDDSpaceNoTime = "[SentOnAsGMT_YY MM DD_NoTime]";

        public const string SentOnAsGMTYYYYMMDDDashNoTime = "[SentOnAsGMT_YYYY-MM-DD_NoTime]";

        public const string SentOnAsGMTYYYYMMDDSpaceNoTime = "[SentOnAsGMT_YYYY MM DD_NoTime]";

        public const string SentOnAsGMTYYMMDDDashWithTime = "[SentOnAsGMT_YY-MM-DD_WithTime]";

        public const string SentOnAsGMTYYMMDDSpaceWithTime = "[SentOnAsGMT_YY MM DD_WithTime]";

        public const string SentOnAsGMTYYYYMMDDDashWithTime = "[SentOnAsGMT_YYYY-MM-DD_WithTime]";

        public const string SentOnAsGMTYYYYMMDDSpaceWithTime = "[SentOnAsGMT_YYYY MM DD_WithTime]";

        /// <summary>
        /// The prefix identifying any sent-on token.
        /// </summary>
        public const string SentOnIdentifier = "[SentOn";

        /// <summary>
        /// The local date and time the message was sent, in the form [SentOn_[<Microsoft .NET date and time format>]].
        /// </summary>
        public const string GenericSentOn = "[SentOn_[";

        /// <summary>
        /// This closes both GenericSentOn and GenericSentOnAsGMT, and the text between them is a
        /// .NET date format. For a message sent on 22 Mar 2020, "[SentOn_[yyyy-MM-dd]]" gives the
        /// format "yyyy-MM-dd", which produces "2020-03-22".
        /// </summary>
        public const string GenericSentOnTerminator = "]]";

        /// <summary>
        /// The Universal Temporal Coordinated (UTC) date and time that the message was sent, in the form [SentOnAsGMT_[<Microsoft .NET date and time format>]].
        /// </summary>
        public const string GenericSentOnAsGMT = "[SentOnAsGMT_[";

        /// <summary>
        /// The date and time the message was composed.
        /// </summary>
        public const string CreationTime = "[CreationTime]";

        /// <summary>
        /// The local date and time that the message was created in binary format.
        /// </summary>
        public const string CreationTimeAsDbl = "[CreationTimeAsDbl]";

        /// <summary>
        /// The local date and time that the message was created in hexadecimal format.
        /// </summary>
        public const string CreationTimeAsHex = "[CreationTimeAsHex]";

        /// <summary>
        /// The local date and time, down to millisecond precision, that the message was created.
        /// </summary>
        public const string CreationTimeToMillisecond = "[CreationTimeToMillisecond]";

        /// <summary>
        /// A date representing when the item was created, in the form ddmmmyy.
        /// </summary>
        public const string CreatedddmmmyyyNoTime = "[Created_ddmmmyy_NoTime]";

        /// <summary>
        /// A date and time representing when the item was created.
        /// This property has the form [yyyymmdd_NoTime] e.g. 20200322 for 22 Mar 2020
        /// </summary>
        public const string CreatedyyyymmddNoTime = "[Created_yyyymmdd_NoTime]";

        /// <summary>
        /// The display name of the sender of the message.
        /// </summary>
        public const string SenderName = "[SenderName]";

        /// <summary>
        /// The display name of the sender of the message in hexadecimal format.
        /// </summary>
        public const string SenderNameAsHex = "[SenderNameAsHex]";

        /// <summary>
        /// The display name of the sender of the message on whose behalf the message was sent when the sender is using delegate access to a Microsoft Exchange Server mailbox.
        /// </summary>
        public const string SentOnBehalfOfName = "[SentOnBehalfOfName]";

        /// <summary>
        /// The display name of the sender of the message on whose behalf the message was sent when the sender is using delegate access to a Microsoft Exchange Server mailbox in hexadecimal format.
        /// </summary>
        public const string SentOnBehalfOfNameAsHex = "[SentOnBehalfOfNameAsHex]";

        /// <summary>
        /// The subject of the message, for example, "Fiscal Year End Budget Due".
        /// </summary>
        public const string Subject = "[Subject]";

        /// <summary>
        /// The subject of the message in hexadecimal format.
        /// </summary>
        public const string SubjectAsHex = "[SubjectAsHex]";

        /// <summary>
        /// The first n characters in the email subject, where n is a value greater than 0, in the form [Subject_First_[<n>]]. If there are fewer than n characters in the subject then the entire subject will be returned.
        /// </summary>
        public const string SubjectFirst = "[Subject_First";

        /// <summary>
        /// The display names of the message recipients. Separators are semi-colon characters.
        /// </summary>
        public const string To = "[To]";

        /// <summary>
        /// The display names of the message recipients in hexadecimal format.
        /// </summary>
        public const string ToAsHex = "[ToAsHex]";

        /// <summary>
        /// The message's importance level, for example Low, Normal or High.
        /// </summary>
        public const string Importance = "[Importance]";

        /// <summary>
        /// The size in kilobytes of the email.
        /// </summary>
        public const string Size = "[Size]";

        /// <summary>
        /// A text string entered by the user which is included in the email file name, in the form [Text_<String>].
        /// </summary>
        public const string FixedText = "[Text_";
    }
}
