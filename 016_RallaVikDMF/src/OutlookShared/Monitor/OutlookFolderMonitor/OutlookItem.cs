/*
 * A snapshot of an item's EntryID and Subject, read once through dynamic binding and stored as the
 * cache value under its EntryID.
 */
namespace RallaVik.DMF.OutlookShared.Monitor.OutlookFolderMonitor
{
    public class OutlookItem
    {
        public string EntryID { get; private set; }
        public string Subject { get; private set; }
        private OutlookItem() { }
        public static OutlookItem FromItem(dynamic item)
        {
            return new OutlookItem
            {
                EntryID = item.EntryID,
                Subject = item.Subject
            };
        }
    }
}
