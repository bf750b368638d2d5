// Stand-in for the CSOM change log types (ChangeQuery, ChangeToken, Change*, ChangeCollection; SharePoint CSOM, not
// served here). The in-memory farm keeps no change log: a change query returns no changes, and its last change token
// is the token the query started from.
using System;

namespace Microsoft.SharePoint.Client
{
    public class ChangeToken
    {
        public string StringValue { get; set; }

        /// <summary>A token for the current moment, in SharePoint's form "1;scope;id;ticks;-1".</summary>
        internal static ChangeToken Now(int scope, Guid id) => new ChangeToken { StringValue = $"1;{scope};{id};{DateTime.UtcNow.Ticks};-1" };
    }

    public class ChangeQuery
    {
        public ChangeQuery()
        {
        }

        public ChangeQuery(bool allChangeTypes, bool allObjectTypes)
        {
            Add = Update = DeleteObject = Rename = Move = allChangeTypes;
            Item = List = Web = allObjectTypes;
        }

        public bool Add { get; set; }

        public bool Update { get; set; }

        public bool DeleteObject { get; set; }

        public bool Rename { get; set; }

        public bool Move { get; set; }

        public bool Item { get; set; }

        public bool List { get; set; }

        public bool Web { get; set; }

        public ChangeToken ChangeTokenStart { get; set; }

        /// <summary>The farm's answer: no changes since the start token.</summary>
        internal ChangeCollection NoChanges(ClientRuntimeContext context) => new ChangeCollection(context) { LastChangeToken = ChangeTokenStart };
    }

    public class Change : ClientObject
    {
        public Change(ClientRuntimeContext context) : base(context)
        {
        }
    }

    public class ChangeItem : Change
    {
        public ChangeItem(ClientRuntimeContext context) : base(context)
        {
        }

        public int ItemId { get; internal set; }

        public Guid ListId { get; internal set; }
    }

    public class ChangeList : Change
    {
        public ChangeList(ClientRuntimeContext context) : base(context)
        {
        }

        public Guid ListId { get; internal set; }
    }

    public class ChangeWeb : Change
    {
        public ChangeWeb(ClientRuntimeContext context) : base(context)
        {
        }

        public Guid WebId { get; internal set; }
    }

    public class ChangeCollection : ClientObjectCollection<Change>
    {
        public ChangeCollection(ClientRuntimeContext context) : base(context)
        {
        }

        public ChangeToken LastChangeToken { get; internal set; }
    }
}
