namespace RallaVik.DMF.ServiceTypes
{
    /// <summary>
    /// Each enum in this file starts at zero, so unset values mean Anything, Immediate, File or
    /// All.
    /// </summary>
    public enum AlertFilter
    {
        Anything = 0,
        ChangeDocument,
        ChangeDocumentCreatedByMe,
        ChangeDocumentModifiedByMe,
        ViewFilter,
    }

    public enum AlertFrequency
    {
        Immediate = 0,
        Daily,
        Weekly
    }

    public enum AlertItem
    {
        File = 0,
        Folder,
        Library,
    }

    public enum AlertTrigger
    {
        All = 0,
        AddObject,
        ModifyObject,
        DeleteObject,
        Discussion,
    }
}
