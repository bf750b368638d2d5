// Stand-in for Microsoft.SharePoint.Client.CopyMigrationInfo (SharePoint CSOM, not served here):
// the handle of a SharePoint Online copy job. No member is called by the parts.
namespace Microsoft.SharePoint.Client
{
    public class CopyMigrationInfo
    {
    }
}

namespace Microsoft.SharePoint.Client
{
    public enum MigrationNameConflictBehavior
    {
        Fail = 0,
        Replace = 1,
        KeepBoth = 2
    }

    public class CopyMigrationOptions
    {
        public bool IsMoveMode { get; set; }

        public bool AllowSchemaMismatch { get; set; }

        public bool AllowSmallerVersionLimitOnDestination { get; set; }

        public bool IgnoreVersionHistory { get; set; }

        public MigrationNameConflictBehavior NameConflictBehavior { get; set; }
    }
}
