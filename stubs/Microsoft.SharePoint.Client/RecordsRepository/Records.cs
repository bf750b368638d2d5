// Stand-in for Microsoft.SharePoint.Client.RecordsRepository.Records (SharePoint CSOM, not served here): declaring an
// item of the in-memory farm as a record stamps it, as the server does, in _vti_ItemDeclaredRecord.
using System;

namespace Microsoft.SharePoint.Client.RecordsRepository
{
    public static class Records
    {
        public static void DeclareItemAsRecord(ClientContext context, ListItem item) => Stamp(item, DateTime.UtcNow);

        public static void UndeclareItemAsRecord(ClientContext context, ListItem item) => Stamp(item, null);

        private static void Stamp(ListItem item, DateTime? declared)
        {
            if (item.Missing)
            {
                InMemoryFarm.Fail("File Not Found.", "System.IO.FileNotFoundException");
                return;
            }
            item["_vti_ItemDeclaredRecord"] = declared;
        }
    }
}
