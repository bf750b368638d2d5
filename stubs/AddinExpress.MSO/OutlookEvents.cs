// Stand-in for the Add-in Express Outlook event components (Add-in Express, not served here): ADXOutlookAppEvents
// (application, inspector and explorer events) and the folder / items event classes. They attach to the events of
// whatever Outlook object model they are given (the Outlook stand-in in stubs/), found by their Outlook names.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;

namespace AddinExpress.MSO
{
    public delegate void ADXOlItemSend_EventHandler(object sender, ADXOlItemSendEventArgs e);
    public delegate void ADXOlInspector_EventHandler(object sender, object inspector, string folderName);
    public delegate void ADXOlExplorer_EventHandler(object sender, object explorer);

    public class ADXOlItemSendEventArgs : EventArgs
    {
        public ADXOlItemSendEventArgs(object item) => Item = item;
        public object Item { get; }
        public bool Cancel { get; set; }
    }

    /// <summary>Attaches handlers to the Outlook events of an object by name (the events of the Outlook model).</summary>
    internal static class OutlookEventHook
    {
        public static Action Attach(object source, string eventName, object target, string methodName)
        {
            if (source == null)
                return () => { };
            var type = source.GetType();
            var ev = new[] { type }.Concat(type.GetInterfaces())
                .Select(t => t.GetEvent(eventName, BindingFlags.Public | BindingFlags.Instance)).FirstOrDefault(e => e != null);
            if (ev == null)
                return () => { };
            MethodInfo method = null;
            for (var t = target.GetType(); method == null && t != null; t = t.BaseType)
                method = t.GetMethod(methodName, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly);
            var handler = Delegate.CreateDelegate(ev.EventHandlerType, target, method);
            ev.AddEventHandler(source, handler);
            return () => ev.RemoveEventHandler(source, handler);
        }

        public static object Get(object source, string propertyName)
        {
            var type = source?.GetType();
            var p = type == null ? null : new[] { type }.Concat(type.GetInterfaces())
                .Select(t => t.GetProperty(propertyName)).FirstOrDefault(x => x != null);
            if (p != null)
                return p.GetValue(source);
            var m = type?.GetMethod(propertyName, Type.EmptyTypes);
            return m?.Invoke(source, null);
        }
    }

    public class ADXOutlookAppEvents : Component, IADXConnectable
    {
        private readonly List<Action> _detach = new List<Action>();
        private ADXAddinModule _module;

        public ADXOutlookAppEvents() { }
        public ADXOutlookAppEvents(IContainer container) => container?.Add(this);

        public event EventHandler Quit;
        public event ADXOlItemSend_EventHandler ItemSend;
        public event ADXOlInspector_EventHandler NewInspector;
        public event ADXOlInspector_EventHandler InspectorActivate;
        public event ADXOlExplorer_EventHandler ExplorerSelectionChange;
        public event ADXOlExplorer_EventHandler ExplorerFolderSwitch;

        public void Connect(ADXAddinModule module)
        {
            _module = module;
            var app = module.HostApplication;
            _detach.Add(OutlookEventHook.Attach(app, "ItemSend", this, nameof(OnItemSend)));
            _detach.Add(OutlookEventHook.Attach(app, "Quit", this, nameof(OnQuit)));
            _detach.Add(OutlookEventHook.Attach(OutlookEventHook.Get(app, "Inspectors"), "NewInspector", this, nameof(OnNewInspector)));
            var explorer = OutlookEventHook.Get(app, "ActiveExplorer");
            _detach.Add(OutlookEventHook.Attach(explorer, "SelectionChange", this, nameof(OnSelectionChange)));
            _detach.Add(OutlookEventHook.Attach(explorer, "FolderSwitch", this, nameof(OnFolderSwitch)));
            _explorer = explorer;
        }

        public void Disconnect()
        {
            _detach.ForEach(d => d());
            _detach.Clear();
        }

        private object _explorer;

        private void OnItemSend(object item, ref bool cancel)
        {
            var e = new ADXOlItemSendEventArgs(item) { Cancel = cancel };
            _module.Raise(() => ItemSend?.Invoke(this, e));
            cancel = e.Cancel;
        }

        private void OnQuit() => _module.Raise(() => Quit?.Invoke(this, EventArgs.Empty));

        private void OnNewInspector(object inspector)
        {
            _module.Raise(() => NewInspector?.Invoke(this, inspector, FolderName(inspector)));
            _detach.Add(OutlookEventHook.Attach(inspector, "Activate", new InspectorActivation(this, inspector), nameof(InspectorActivation.OnActivate)));
        }

        private void OnSelectionChange() => _module.Raise(() => ExplorerSelectionChange?.Invoke(this, _explorer));

        private void OnFolderSwitch() => _module.Raise(() => ExplorerFolderSwitch?.Invoke(this, _explorer));

        private static string FolderName(object inspector)
        {
            try
            {
                return OutlookEventHook.Get(OutlookEventHook.Get(OutlookEventHook.Get(inspector, "CurrentItem"), "Parent"), "Name") as string ?? string.Empty;
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        private sealed class InspectorActivation
        {
            private readonly ADXOutlookAppEvents _owner;
            private readonly object _inspector;

            public InspectorActivation(ADXOutlookAppEvents owner, object inspector)
            {
                _owner = owner;
                _inspector = inspector;
            }

            public void OnActivate() => _owner._module.Raise(() => _owner.InspectorActivate?.Invoke(_owner, _inspector, FolderName(_inspector)));
        }
    }

    /// <summary>Base of the folder / items event classes: connects to one Outlook folder.</summary>
    public abstract class ADXOutlookEventsBase : IDisposable
    {
        private readonly List<Action> _detach = new List<Action>();

        protected ADXOutlookEventsBase(ADXAddinModule module) => Module = module;

        protected ADXAddinModule Module { get; }

        public bool IsConnected => _detach.Count > 0;

        public void ConnectTo(object folder, bool eventClassReleasesComObject, bool connectToSubFolders = false)
        {
            RemoveConnection();
            Hook(folder, (source, eventName, method) => _detach.Add(OutlookEventHook.Attach(source, eventName, this, method)));
        }

        internal abstract void Hook(object folder, Action<object, string, string> attach);

        public void RemoveConnection()
        {
            _detach.ForEach(d => d());
            _detach.Clear();
        }

        public virtual void Dispose() => RemoveConnection();
    }

    public class ADXOutlookItemsEvents : ADXOutlookEventsBase
    {
        public ADXOutlookItemsEvents(ADXAddinModule module) : base(module) { }

        internal override void Hook(object folder, Action<object, string, string> attach)
        {
            var items = OutlookEventHook.Get(folder, "Items");
            attach(items, "ItemAdd", nameof(OnItemAdd));
            attach(items, "ItemChange", nameof(OnItemChange));
            attach(items, "ItemRemove", nameof(OnItemRemove));
        }

        private void OnItemAdd(object item) => Module.Raise(() => ProcessItemAdd(item));
        private void OnItemChange(object item) => Module.Raise(() => ProcessItemChange(item));
        private void OnItemRemove() => Module.Raise(ProcessItemRemove);

        public virtual void ProcessItemAdd(object item) { }
        public virtual void ProcessItemChange(object item) { }
        public virtual void ProcessItemRemove() { }
    }

    public class ADXOutlookFoldersEvents : ADXOutlookEventsBase
    {
        public ADXOutlookFoldersEvents(ADXAddinModule module) : base(module) { }

        internal override void Hook(object folder, Action<object, string, string> attach)
        {
            var folders = OutlookEventHook.Get(folder, "Folders");
            attach(folders, "FolderAdd", nameof(OnFolderAdd));
            attach(folders, "FolderChange", nameof(OnFolderChange));
            attach(folders, "FolderRemove", nameof(OnFolderRemove));
        }

        private void OnFolderAdd(object folder) => Module.Raise(() => ProcessFolderAdd(folder));
        private void OnFolderChange(object folder) => Module.Raise(() => ProcessFolderChange(folder));
        private void OnFolderRemove() => Module.Raise(ProcessFolderRemove);

        public virtual void ProcessFolderAdd(object folder) { }
        public virtual void ProcessFolderChange(object folder) { }
        public virtual void ProcessFolderRemove() { }
    }
}
