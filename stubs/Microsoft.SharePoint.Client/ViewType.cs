// Stand-in for Microsoft.SharePoint.Client.ViewType (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client
{
    [Flags]
    public enum ViewType
    {
        None = 0,
        Html = 1,
        Grid = 2048,
        Calendar = 524288,
        Recurrence = 8193,
        Chart = 131072,
        Gantt = 67108864
    }
}
