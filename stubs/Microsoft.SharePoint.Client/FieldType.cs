// Stand-in for Microsoft.SharePoint.Client.FieldType (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public enum FieldType
    {
        Invalid = 0,
        Integer = 1,
        Text = 2,
        Note = 3,
        DateTime = 4,
        Counter = 5,
        Choice = 6,
        Lookup = 7,
        Boolean = 8,
        Number = 9,
        Currency = 10,
        URL = 11,
        Computed = 12,
        Threading = 13,
        Guid = 14,
        MultiChoice = 15,
        GridChoice = 16,
        Calculated = 17,
        File = 18,
        Attachments = 19,
        User = 20,
        Recurrence = 21,
        CrossProjectLink = 22,
        ModStat = 23,
        Error = 24,
        ContentTypeId = 25
    }

    public enum DateTimeFieldFormatType
    {
        DateOnly = 0,
        DateTime = 1
    }
}
