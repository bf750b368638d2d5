/*
 * Plain property bag with an entry id, sent time, subject and save-on-send operation value, and no
 * logic.
 */
using System;

namespace RallaVik.DMF.LocalService.Service
{
    public class SendAndSaveObject
    {
        public string EntryId { get; set; }
        public DateTime SentTime { get; set; }
        public string Subject { get; set; }
        public string SaveOnSendOperation { get; set; }
    }
}
