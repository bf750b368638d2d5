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
        // the names the local service (023) uses, by SharePoint's filter index
        SomeoneElseChangedDocument = Anything,
        DocumentCreatedByMe = ChangeDocument,
        DocumentCreatedByMeModifiedByOtherPeople = ChangeDocumentCreatedByMe,
        DocumentModifiedByMe = ChangeDocumentModifiedByMe,
        ViewChanges = ViewFilter,
    }

    public enum AlertFrequency
    {
        Immediate = 0,
        Daily,
        Weekly,
        Immediately = Immediate
    }

    public enum AlertItem
    {
        File = 0,
        Folder,
        Library,
        // an alert on one item (the explorer sets it on a folder)
        Item = Folder,
    }

    public enum AlertTrigger
    {
        All = 0,
        AddObject,
        ModifyObject,
        DeleteObject,
        Discussion,
        // the names the local service (023) uses
        WhenAnythingChanges = All,
        WhenNewItemsAreAdded = AddObject,
        WhenExistingItemsAreEdited = ModifyObject,
        WhenItemsAreDeleted = DeleteObject,
        WhenDiscussionsAreUpdated = Discussion,
    }
}
