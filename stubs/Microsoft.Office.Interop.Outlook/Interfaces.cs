// Stand-in for the Outlook primary interop assembly (Outlook interop, not served here): the interfaces and enums of
// Microsoft.Office.Interop.Outlook that the parts call, with the real names; the in-memory Outlook is ApplicationClass.
using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public delegate void ApplicationEvents_11_ItemSendEventHandler(object Item, ref bool Cancel);
    public delegate void ItemsEvents_ItemAddEventHandler(object Item);
    public delegate void ItemsEvents_ItemChangeEventHandler(object Item);
    public delegate void ItemsEvents_ItemRemoveEventHandler();
    public delegate void FoldersEvents_FolderAddEventHandler(MAPIFolder Folder);
    public delegate void FoldersEvents_FolderChangeEventHandler(MAPIFolder Folder);
    public delegate void FoldersEvents_FolderRemoveEventHandler();

    public interface _Application
    {
        object CreateItem(OlItemType ItemType);
        Explorer ActiveExplorer();
        Inspector ActiveInspector();
        NameSpace GetNamespace(string Type);
        NameSpace Session { get; }
        Explorers Explorers { get; }
        Application Application { get; }
        string Name { get; }
        string Version { get; }
        object ActiveWindow();
    }

    public interface ApplicationEvents_11_Event
    {
        event ApplicationEvents_11_ItemSendEventHandler ItemSend;
    }

    [ComImport, Guid("00063001-0000-0000-C000-000000000046"), CoClass(typeof(ApplicationClass))]
    public interface Application : _Application, ApplicationEvents_11_Event
    {
    }

    public interface _NameSpace
    {
        string Type { get; }
        bool Offline { get; }
        Recipient CurrentUser { get; }
        Application Application { get; }
        Folders Folders { get; }
        Categories Categories { get; }
        Stores Stores { get; }
        MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType);
        object GetItemFromID(string EntryIDItem, object EntryIDStore = null);
        MAPIFolder GetFolderFromID(string EntryIDFolder, object EntryIDStore = null);
        NameSpace Session { get; }
        OlExchangeConnectionMode ExchangeConnectionMode { get; }
    }

    public interface NameSpace : _NameSpace
    {
    }

    public interface Explorers : IEnumerable
    {
        int Count { get; }
    }

    public interface _Explorer
    {
        Application Application { get; }
        NameSpace Session { get; }
        Selection Selection { get; }
        MAPIFolder CurrentFolder { get; set; }
        object ActiveInlineResponse { get; }
        string Caption { get; }
        void Activate();
        void ShowPane(object Pane, bool Visible);
    }

    public interface Explorer : _Explorer, ExplorerEvents_10_Event
    {
    }

    public interface Selection : IEnumerable
    {
        int Count { get; }
        object Parent { get; }
        OlSelectionLocation Location { get; }
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        object this[object Index] { get; }
        object Item(object Index);
    }

    public interface Inspector
    {
        object CurrentItem { get; }
        OlEditorType EditorType { get; }
        object WordEditor { get; }
        bool IsWordMail();
        void Activate();
        void Display(object Modal = null);
        void Close(OlInspectorClose SaveMode);
    }

    public interface MAPIFolder
    {
        string Description { get; set; }
        string Name { get; set; }
        string EntryID { get; }
        string StoreID { get; }
        string FolderPath { get; }
        object Parent { get; }
        Store Store { get; }
        Items Items { get; }
        Folders Folders { get; }
        Application Application { get; }
        NameSpace Session { get; }
        OlItemType DefaultItemType { get; }
        string FullFolderPath { get; }
        bool WebViewOn { get; set; }
        string WebViewURL { get; set; }
        void Delete();
    }

    public interface Folder : MAPIFolder
    {
    }

    public interface Folders : IEnumerable
    {
        int Count { get; }
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        MAPIFolder this[object Index] { get; }
        MAPIFolder Item(object Index);
        MAPIFolder Add(string Name, object Type = null);
        void Remove(int Index);
    }

    public interface Store
    {
        string StoreID { get; }
        string DisplayName { get; }
        MAPIFolder GetRootFolder();
        OlExchangeStoreType ExchangeStoreType { get; }
        string FilePath { get; }
        MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType);
    }

    public interface Stores : IEnumerable
    {
        int Count { get; }
    }

    public interface _Items : IEnumerable
    {
        int Count { get; }
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        object this[object Index] { get; }
        object Item(object Index);
        Items Restrict(string Filter);
        object Add(object Type = null);
        object GetFirst();
        object GetNext();
    }

    public interface ItemsEvents_Event
    {
        event ItemsEvents_ItemAddEventHandler ItemAdd;
        event ItemsEvents_ItemChangeEventHandler ItemChange;
        event ItemsEvents_ItemRemoveEventHandler ItemRemove;
    }

    public interface Items : _Items, ItemsEvents_Event
    {
    }

    public interface _MailItem
    {
        Application Application { get; }
        NameSpace Session { get; }
        object Parent { get; }
        OlObjectClass Class { get; }
        string EntryID { get; }
        string MessageClass { get; set; }
        string Subject { get; set; }
        string Body { get; set; }
        string HTMLBody { get; set; }
        OlBodyFormat BodyFormat { get; set; }
        string To { get; set; }
        string CC { get; set; }
        string BCC { get; set; }
        string SenderName { get; }
        string SenderEmailAddress { get; }
        string SenderEmailType { get; }
        string SentOnBehalfOfName { get; set; }
        AddressEntry Sender { get; set; }
        DateTime ReceivedTime { get; }
        DateTime SentOn { get; }
        DateTime CreationTime { get; }
        DateTime LastModificationTime { get; }
        bool Sent { get; }
        bool Saved { get; }
        int Size { get; }
        string Categories { get; set; }
        string ConversationTopic { get; }
        string ConversationID { get; }
        OlImportance Importance { get; set; }
        OlSensitivity Sensitivity { get; set; }
        Recipients Recipients { get; }
        Recipients ReplyRecipients { get; }
        Attachments Attachments { get; }
        UserProperties UserProperties { get; }
        PropertyAccessor PropertyAccessor { get; }
        Inspector GetInspector { get; }
        void Save();
        void SaveAs(string Path, object Type = null);
        void Send();
        void Delete();
        void Display(object Modal = null);
        void Close(OlInspectorClose SaveMode);
        object Move(MAPIFolder DestFldr);
        object Copy();
    }

    public interface MailItem : _MailItem
    {
    }

    public interface ContactItem : _ContactItem { }

    public interface _ContactItem
    {
        object Parent { get; }
        string Subject { get; set; }
        string EntryID { get; }
        string FullName { get; }
        string Email1Address { get; }
    }

    public interface AppointmentItem : _AppointmentItem { }

    public interface _AppointmentItem
    {
        object Parent { get; }
        string EntryID { get; }
        string Subject { get; }
        DateTime Start { get; }
    }

    public interface _Recipient
    {
        string Name { get; }
        string Address { get; }
        AddressEntry AddressEntry { get; }
        int Type { get; set; }
        PropertyAccessor PropertyAccessor { get; }
        bool Resolve();
    }

    public interface Recipient : _Recipient
    {
    }

    public interface Recipients : _Recipients
    {
    }

    public interface _Recipients : IEnumerable
    {
        int Count { get; }
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        Recipient this[object Index] { get; }
        Recipient Item(object Index);
        Recipient Add(string Name);
        bool ResolveAll();
    }

    public interface AddressEntry : _AddressEntry
    {
    }

    public interface _AddressEntry
    {
        string Name { get; }
        string Address { get; }
        string Type { get; }
        OlAddressEntryUserType AddressEntryUserType { get; }
        PropertyAccessor PropertyAccessor { get; }
        ExchangeUser GetExchangeUser();
    }

    public interface ExchangeUser
    {
        string PrimarySmtpAddress { get; }
    }

    public interface Actions { }
    public interface Conflicts { }
    public interface FormDescription { }
    public interface ItemProperties { }
    public interface Links { }
    public enum OlExchangeStoreType { olPrimaryExchangeMailbox = 0, olExchangeMailbox = 1, olExchangePublicFolder = 2, olNotExchange = 3, olExchangeNotMailboxStore = 4, olAdditionalExchangeMailbox = 5 }
    public enum OlExchangeConnectionMode { olNoExchange = 0, olOffline = 100, olCachedOffline = 200, olDisconnected = 300, olCachedDisconnected = 400, olCachedConnectedHeaders = 500, olCachedConnectedDrizzle = 600, olCachedConnectedFull = 700, olOnline = 800 }
    public enum OlPane { olOutlookBar = 1, olFolderList = 2, olPreview = 3, olNavigationPane = 4, olToDoBar = 5 }
    public enum OlSelectionLocation { olViewList = 1, olToDoBarTaskList = 2, olToDoBarAppointmentList = 3, olDailyTaskList = 4, olAttachmentWell = 5 }
    public enum OlDownloadState { olHeaderOnly = 0, olFullItem = 1 }
    public enum OlFlagIcon { olNoFlagIcon = 0, olPurpleFlagIcon = 1, olOrangeFlagIcon = 2, olGreenFlagIcon = 3, olYellowFlagIcon = 4, olBlueFlagIcon = 5, olRedFlagIcon = 6 }
    public enum OlFlagStatus { olNoFlag = 0, olFlagComplete = 1, olFlagMarked = 2 }
    public enum OlPermission { olUnrestricted = 0, olDoNotForward = 1, olPermissionTemplate = 2 }
    public enum OlPermissionService { olUnknown = 0, olWindows = 1, olPassport = 2 }
    public enum OlRemoteStatus { olRemoteStatusNone = 0, olUnMarked = 1, olMarkedForDownload = 2, olMarkedForCopy = 3, olMarkedForDelete = 4 }
    public interface _NoteItem { object Parent { get; } string Subject { get; set; } string EntryID { get; } }
    public interface NoteItem : _NoteItem { }
    public interface _PostItem { object Parent { get; } string Subject { get; set; } string EntryID { get; } DateTime SentOn { get; } }
    public interface PostItem : _PostItem { }
    public interface _MeetingItem { object Parent { get; } string Subject { get; set; } string EntryID { get; } bool Sent { get; } }
    public interface MeetingItem : _MeetingItem { }
    public interface _TaskItem { object Parent { get; } string Subject { get; set; } string EntryID { get; } }
    public interface TaskItem : _TaskItem { }
    public interface _TaskRequestItem { object Parent { get; } string Subject { get; set; } string EntryID { get; } }
    public interface TaskRequestItem : _TaskRequestItem { }
    public interface _TaskRequestAcceptItem { object Parent { get; } string Subject { get; set; } string EntryID { get; } }
    public interface TaskRequestAcceptItem : _TaskRequestAcceptItem { }
    public interface _TaskRequestDeclineItem { object Parent { get; } string Subject { get; set; } string EntryID { get; } }
    public interface TaskRequestDeclineItem : _TaskRequestDeclineItem { }
    public interface _TaskRequestUpdateItem { object Parent { get; } string Subject { get; set; } string EntryID { get; } }
    public interface TaskRequestUpdateItem : _TaskRequestUpdateItem { }
    public interface _ReportItem { object Parent { get; } string Subject { get; set; } string EntryID { get; } }
    public interface ReportItem : _ReportItem { }
    public interface _DocumentItem { object Parent { get; } string Subject { get; set; } string EntryID { get; } }
    public interface _SharingItem { object Parent { get; } string Subject { get; set; } string EntryID { get; } }

    public interface Attachments : IEnumerable
    {
        int Count { get; }
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        Attachment this[object Index] { get; }
        Attachment Item(object Index);
        Attachment Add(object Source, object Type = null, object Position = null, object DisplayName = null);
        void Remove(int Index);
    }

    public interface Attachment
    {
        string FileName { get; }
        string DisplayName { get; set; }
        string PathName { get; }
        int Index { get; }
        int Size { get; }
        OlAttachmentType Type { get; }
        PropertyAccessor PropertyAccessor { get; }
        void SaveAsFile(string Path);
        void Delete();
    }

    public interface UserProperties : IEnumerable
    {
        int Count { get; }
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        UserProperty this[object Index] { get; }
        UserProperty Item(object Index);
        UserProperty Add(string Name, OlUserPropertyType Type, object AddToFolderFields = null, object DisplayFormat = null);
        UserProperty Find(string Name, object Custom = null);
        void Remove(int Index);
    }

    public interface UserProperty
    {
        string Name { get; }
        object Value { get; set; }
        OlUserPropertyType Type { get; }
        void Delete();
    }

    public interface Categories : IEnumerable
    {
        int Count { get; }
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        Category this[object Index] { get; }
        Category Item(object Index);
        Category Add(string Name, object Color = null, object ShortcutKey = null);
        void Remove(object Index);
    }

    public interface Category
    {
        string Name { get; set; }
        OlCategoryColor Color { get; set; }
        string CategoryID { get; }
    }

    public interface PropertyAccessor
    {
        object GetProperty(string SchemaName);
        void SetProperty(string SchemaName, object Value);
        string BinaryToString(object Value);
        void DeleteProperty(string SchemaName);
    }

    public enum OlItemType { olMailItem = 0, olAppointmentItem = 1, olContactItem = 2, olTaskItem = 3, olPostItem = 6 }
    public enum OlAttachmentType { olByValue = 1, olByReference = 4, olEmbeddeditem = 5, olOLE = 6 }
    public enum OlDefaultFolders { olFolderDeletedItems = 3, olFolderOutbox = 4, olFolderSentMail = 5, olFolderInbox = 6, olFolderDrafts = 16 }
    public enum OlObjectClass { olApplication = 0, olNamespace = 1, olFolder = 2, olAppointment = 26, olContact = 40, olDocument = 41, olMail = 43, olNote = 44, olPost = 45, olReport = 46, olTask = 48, olTaskRequest = 49, olTaskRequestUpdate = 50,
        olTaskRequestAccept = 51, olTaskRequestDecline = 52, olMeetingRequest = 53, olMeetingCancellation = 54, olMeetingResponseNegative = 55,
        olMeetingResponsePositive = 56, olMeetingResponseTentative = 57, olSharing = 104, olMeetingForwardNotification = 181 }
    public enum OlSaveAsType { olTXT = 0, olRTF = 1, olTemplate = 2, olMSG = 3, olDoc = 4, olHTML = 5, olVCard = 6, olVCal = 7, olICal = 8, olMSGUnicode = 9, olMHTML = 10 }
    public enum OlBodyFormat { olFormatUnspecified = 0, olFormatPlain = 1, olFormatHTML = 2, olFormatRichText = 3 }
    public enum OlEditorType { olEditorText = 1, olEditorHTML = 2, olEditorRTF = 3, olEditorWord = 4 }
    public enum OlInspectorClose { olSave = 0, olDiscard = 1, olPromptForSave = 2 }
    public enum OlImportance { olImportanceLow = 0, olImportanceNormal = 1, olImportanceHigh = 2 }
    public enum OlSensitivity { olNormal = 0, olPersonal = 1, olPrivate = 2, olConfidential = 3 }
    public enum OlMailRecipientType { olOriginator = 0, olTo = 1, olCC = 2, olBCC = 3 }
    public enum OlUserPropertyType { olOutlookInternal = 0, olText = 1, olNumber = 3, olDateTime = 5, olYesNo = 6, olInteger = 20 }
    public enum OlAddressEntryUserType { olExchangeUserAddressEntry = 0, olExchangeDistributionListAddressEntry = 1, olExchangeRemoteUserAddressEntry = 5, olSmtpAddressEntry = 30 }
    public enum OlCategoryColor
    {
        olCategoryColorNone = 0, olCategoryColorRed = 1, olCategoryColorOrange = 2, olCategoryColorPeach = 3, olCategoryColorYellow = 4,
        olCategoryColorGreen = 5, olCategoryColorTeal = 6, olCategoryColorOlive = 7, olCategoryColorBlue = 8, olCategoryColorPurple = 9,
        olCategoryColorMaroon = 10, olCategoryColorSteel = 11, olCategoryColorDarkSteel = 12, olCategoryColorGray = 13
    }
}
