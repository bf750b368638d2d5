// Stand-in for the Outlook application objects (Outlook interop, not served here): an Outlook that holds its folders,
// mail items, categories, user properties and attachments in memory, saves a mail item as .msg (MsgKit), raises
// Items.ItemAdd when an item enters a folder and Application.ItemSend when an item is sent; its default profile is an
// Exchange mailbox, a folder's Folders raise FolderAdd / FolderChange / FolderRemove, an inspector's editor is a Word stand-in document.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Outlook
{
    [ProgId("Outlook.Application")]
    public class ApplicationClass : Application
    {
        public ApplicationClass()
        {
            Session = new NameSpaceClass(this);
            ActiveExplorerObject = new ExplorerClass(this, Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox));
        }

        public NameSpace Session { get; }
        public ExplorerClass ActiveExplorerObject { get; set; }
        public Inspector ActiveInspectorObject { get; set; }
        public Explorers Explorers => new ListCollection<ExplorerClass>(new List<ExplorerClass> { ActiveExplorerObject });
        public Application Application => this;
        public string Name => "Outlook";
        public string Version => "16.0.0.0";

        public event ApplicationEvents_11_ItemSendEventHandler ItemSend;

        public object CreateItem(OlItemType ItemType) => new MailItemClass(this);
        public Explorer ActiveExplorer() => ActiveExplorerObject;
        public Inspector ActiveInspector() => ActiveInspectorObject;
        public NameSpace GetNamespace(string Type) => Session;
        public object ActiveWindow() => (object)ActiveInspectorObject ?? ActiveExplorerObject;

        /// <summary>Sends an item as Outlook does: ItemSend first, which may cancel; else the item goes to Sent Items.</summary>
        internal void SendItem(MailItemClass item)
        {
            bool cancel = false;
            ItemSend?.Invoke(item, ref cancel);
            if (cancel) return;
            item.Sent = true;
            item.SentOn = DateTime.Now;
            ((FolderClass)Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail)).ItemsObject.Insert(item);
        }
    }

    public class NameSpaceClass : NameSpace
    {
        private readonly Dictionary<OlDefaultFolders, FolderClass> _defaults = new Dictionary<OlDefaultFolders, FolderClass>();
        private readonly FolderClass _root;

        public NameSpaceClass(ApplicationClass app)
        {
            Application = app;
            StoreObject = new StoreClass("Mailbox");
            _root = new FolderClass(app, null, StoreObject.DisplayName);
            StoreObject.Root = _root;
            foreach (var f in new[] { (OlDefaultFolders.olFolderInbox, "Inbox"), (OlDefaultFolders.olFolderSentMail, "Sent Items"),
                (OlDefaultFolders.olFolderDeletedItems, "Deleted Items"), (OlDefaultFolders.olFolderOutbox, "Outbox"), (OlDefaultFolders.olFolderDrafts, "Drafts") })
                _defaults[f.Item1] = (FolderClass)_root.Folders.Add(f.Item2);
        }

        public string Type => "MAPI";
        public bool Offline { get; set; }
        public Recipient CurrentUser { get; set; } = new RecipientClass("Test User", "test.user@example.com");
        public Application Application { get; }
        public StoreClass StoreObject { get; }
        public Folders Folders
        {
            get
            {
                var top = new FolderClass((ApplicationClass)Application, null, string.Empty);
                top.Children.List.Add(_root);
                return new FoldersClass(top);
            }
        }
        public Categories Categories { get; } = new CategoriesClass();
        public Stores Stores => new ListCollection<StoreClass>(new List<StoreClass> { StoreObject });

        public NameSpace Session => this;
        /// <summary>A default profile: an Exchange mailbox, cached and connected.</summary>
        public OlExchangeConnectionMode ExchangeConnectionMode { get; set; } = OlExchangeConnectionMode.olCachedConnectedFull;
        public MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType) => _defaults[FolderType];

        public object GetItemFromID(string EntryIDItem, object EntryIDStore = null) =>
            _root.AllFolders().SelectMany(f => f.ItemsObject.List).FirstOrDefault(i => i.EntryID == EntryIDItem)
            ?? throw new COMException("The operation failed. An object could not be found.", unchecked((int)0x8004010F));

        public MAPIFolder GetFolderFromID(string EntryIDFolder, object EntryIDStore = null) =>
            _root.AllFolders().FirstOrDefault(f => f.EntryID == EntryIDFolder)
            ?? throw new COMException("The operation failed. An object could not be found.", unchecked((int)0x8004010F));
    }

    public class StoreClass : Store
    {
        public StoreClass(string name) => DisplayName = name;
        internal FolderClass Root;
        public string StoreID { get; } = NewId();
        public string DisplayName { get; }
        public MAPIFolder GetRootFolder() => Root;
        public OlExchangeStoreType ExchangeStoreType { get; set; } = OlExchangeStoreType.olPrimaryExchangeMailbox;
        public string FilePath => string.Empty;
        public MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType) => Root.Session.GetDefaultFolder(FolderType);
        internal static string NewId() => Guid.NewGuid().ToString("N").ToUpperInvariant();
    }

    public class ExplorerClass : Explorer
    {
        public ExplorerClass(ApplicationClass app, MAPIFolder folder)
        {
            Application = app;
            CurrentFolder = folder;
            SelectionObject = new SelectionClass(this);
        }

        public Application Application { get; }
        public NameSpace Session => Application.Session;
        public SelectionClass SelectionObject { get; }
        public Selection Selection => SelectionObject;
        public object ActiveInlineResponse { get; set; }
        public string Caption => CurrentFolder?.Name + " - Outlook";
        public void Activate() { }
        public void ShowPane(object Pane, bool Visible) { }

        private MAPIFolder _currentFolder;

        /// <summary>Switching folder raises BeforeFolderSwitch (which may cancel), then FolderSwitch.</summary>
        public MAPIFolder CurrentFolder
        {
            get => _currentFolder;
            set
            {
                bool cancel = false;
                if (_currentFolder != null) BeforeFolderSwitch?.Invoke(value, ref cancel);
                if (cancel) return;
                _currentFolder = value;
                if (value != null) FolderSwitch?.Invoke();
            }
        }

        public event ExplorerEvents_10_CloseEventHandler Close;
        public event ExplorerEvents_10_BeforeFolderSwitchEventHandler BeforeFolderSwitch;
        public event ExplorerEvents_10_FolderSwitchEventHandler FolderSwitch;
        public event ExplorerEvents_10_SelectionChangeEventHandler SelectionChange;

        /// <summary>The user selects items in the explorer.</summary>
        public void Select(params object[] items)
        {
            SelectionObject.List.Clear();
            SelectionObject.List.AddRange(items);
            SelectionChange?.Invoke();
        }

        /// <summary>The user closes the explorer window.</summary>
        public void CloseExplorer() => Close?.Invoke();
    }

    public class SelectionClass : ListCollection<object>, Selection
    {
        public OlSelectionLocation Location => OlSelectionLocation.olViewList;
        public SelectionClass(object parent) : base(new List<object>()) => Parent = parent;
        public object Parent { get; }
        public void Select(params object[] items)
        {
            List.Clear();
            List.AddRange(items);
        }
    }

    public class InspectorClass : Inspector
    {
        public InspectorClass(object item) => CurrentItem = item;
        public object CurrentItem { get; }
        public OlEditorType EditorType => OlEditorType.olEditorWord;
        private object _wordEditor;
        /// <summary>The mail's editor: a document of the Word stand-in.</summary>
        public object WordEditor => _wordEditor ??= new Word.ApplicationClass().Documents.Add();
        public bool IsWordMail() => true;
        public void Activate() { }
        public void Display(object Modal = null) { }
        public void Close(OlInspectorClose SaveMode) { }
    }

    public class FolderClass : Folder
    {
        internal readonly ListCollection<FolderClass> Children = new ListCollection<FolderClass>(new List<FolderClass>());

        public FolderClass(ApplicationClass app, FolderClass parent, string name)
        {
            Application = app;
            ParentFolder = parent;
            Name = name;
            ItemsObject = new ItemsClass(this);
            FoldersObject = new FoldersClass(this);
        }

        public string Name { get; set; }
        public string Description { get; set; } = string.Empty;
        public string EntryID { get; } = StoreClass.NewId();
        public string StoreID => Store.StoreID;
        public string FolderPath => ParentFolder == null ? @"\\" + Name : ParentFolder.FolderPath + @"\" + Name;
        internal FolderClass ParentFolder;
        public object Parent => (object)ParentFolder ?? Session;
        public Store Store => ParentFolder == null ? ((NameSpaceClass)Session).StoreObject : ParentFolder.Store;
        public ItemsClass ItemsObject { get; }
        public Items Items => ItemsObject;
        public FoldersClass FoldersObject { get; }
        public Folders Folders => FoldersObject;
        public Application Application { get; }
        public NameSpace Session => Application.Session;
        public OlItemType DefaultItemType => OlItemType.olMailItem;
        public string FullFolderPath => FolderPath;
        public bool WebViewOn { get; set; }
        public string WebViewURL { get; set; }

        public void Delete()
        {
            if (ParentFolder?.Children.List.Remove(this) == true) ParentFolder.FoldersObject.Removed();
        }

        internal IEnumerable<FolderClass> AllFolders() => new[] { this }.Concat(Children.List.SelectMany(c => c.AllFolders()));
    }

    public class FoldersClass : Folders
    {
        private readonly FolderClass _owner;
        public FoldersClass(FolderClass owner) => _owner = owner;
        public int Count => _owner.Children.Count;
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public MAPIFolder this[object Index] => Item(Index);

        public MAPIFolder Item(object Index) => Index is string name
            ? _owner.Children.List.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
              ?? throw new COMException("The attempted operation failed. An object could not be found.", unchecked((int)0x8004010F))
            : (MAPIFolder)_owner.Children.Item(Index);

        public MAPIFolder Add(string Name, object Type = null)
        {
            if (_owner.Children.List.Any(f => string.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase)))
                throw new COMException("Cannot create the folder.", unchecked((int)0x80040604));
            var folder = new FolderClass((ApplicationClass)_owner.Application, _owner, Name);
            _owner.Children.List.Add(folder);
            FolderAdd?.Invoke(folder);
            return folder;
        }

        public void Remove(int Index)
        {
            _owner.Children.List.RemoveAt(Index - 1);
            Removed();
        }

        /// <summary>A sub-folder was added, changed (an item entered or left it) or removed.</summary>
        public event FoldersEvents_FolderAddEventHandler FolderAdd;
        public event FoldersEvents_FolderChangeEventHandler FolderChange;
        public event FoldersEvents_FolderRemoveEventHandler FolderRemove;

        internal void Changed(FolderClass folder) => FolderChange?.Invoke(folder);
        internal void Removed() => FolderRemove?.Invoke();
        public IEnumerator GetEnumerator() => _owner.Children.GetEnumerator();
    }

    public class ItemsClass : ListCollection<MailItemClass>, Items
    {
        private readonly FolderClass _folder;
        private int _next;

        public ItemsClass(FolderClass folder) : base(new List<MailItemClass>()) => _folder = folder;
        private ItemsClass(FolderClass folder, IEnumerable<MailItemClass> items) : base(items.ToList()) => _folder = folder;

        public event ItemsEvents_ItemAddEventHandler ItemAdd;
        public event ItemsEvents_ItemChangeEventHandler ItemChange;
        public event ItemsEvents_ItemRemoveEventHandler ItemRemove;

        /// <summary>Puts an item into the folder and raises ItemAdd, as a delivery or a move does.</summary>
        public void Insert(MailItemClass item)
        {
            item.ParentFolder?.ItemsObject.List.Remove(item);
            item.ParentFolder = _folder;
            List.Add(item);
            ItemAdd?.Invoke(item);
            _folder.ParentFolder?.FoldersObject.Changed(_folder);
        }

        internal void Removed(MailItemClass item)
        {
            if (!List.Remove(item)) return;
            ItemRemove?.Invoke();
            _folder.ParentFolder?.FoldersObject.Changed(_folder);
        }

        internal void Changed(MailItemClass item) => ItemChange?.Invoke(item);

        public object Add(object Type = null)
        {
            var item = new MailItemClass((ApplicationClass)_folder.Application) { ParentFolder = _folder };
            List.Add(item);
            return item;
        }

        /// <summary>Jet filters of the form "[Property] op 'value'" (op one of = &lt;&gt; &lt; &lt;= &gt; &gt;=), joined by AND.</summary>
        public Items Restrict(string Filter)
        {
            var conditions = Regex.Matches(Filter, @"\[(\w+)\]\s*(<=|>=|<>|=|<|>)\s*'([^']*)'").Cast<Match>().ToList();
            if (conditions.Count == 0) throw new COMException("Cannot parse condition.", unchecked((int)0x80020009));
            return new ItemsClass(_folder, List.Where(i => conditions.All(c => Matches(i, c.Groups[1].Value, c.Groups[2].Value, c.Groups[3].Value))));
        }

        private static bool Matches(MailItemClass item, string property, string op, string text)
        {
            object value = typeof(MailItemClass).GetProperty(property)?.GetValue(item)
                ?? throw new COMException($"The property \"{property}\" in the condition is not valid.", unchecked((int)0x80020009));
            int cmp = value is DateTime d
                ? d.CompareTo(DateTime.Parse(text, CultureInfo.CurrentCulture))
                : string.Compare(Convert.ToString(value), text, StringComparison.OrdinalIgnoreCase);
            switch (op)
            {
                case "=": return cmp == 0;
                case "<>": return cmp != 0;
                case "<": return cmp < 0;
                case "<=": return cmp <= 0;
                case ">": return cmp > 0;
                default: return cmp >= 0;
            }
        }

        public object GetFirst()
        {
            _next = 1;
            return GetNext();
        }

        public object GetNext() => _next <= Count ? List[_next++ - 1] : null;
    }

    /// <summary>A 1-based Outlook collection over a list.</summary>
    public class ListCollection<T> : IEnumerable, Explorers, Stores
    {
        public ListCollection(List<T> list) => List = list;
        public List<T> List { get; }
        public int Count => List.Count;
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public object this[object Index] => Item(Index);

        public object Item(object Index)
        {
            if (Index is string name) return ByName(name);
            int i = Convert.ToInt32(Index);
            if (i < 1 || i > List.Count) throw new COMException("Array index out of bounds.", unchecked((int)0x8002000B));
            return List[i - 1];
        }

        public IEnumerator GetEnumerator() => List.ToList().GetEnumerator();

        protected virtual object ByName(string name) =>
            throw new COMException("The attempted operation failed. An object could not be found.", unchecked((int)0x8004010F));
    }
}
