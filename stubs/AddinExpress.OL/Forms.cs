// Stand-in for the Add-in Express Outlook forms (Add-in Express, not served here): the forms manager, its items
// (which form class shows where) and the form base classes. An item creates its form, by the class named in
// FormClassName, when the explorer shows a folder the item applies to (ADXOlFormsManager.ApplyTo).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using AddinExpress.MSO;

namespace AddinExpress.OL
{
    public delegate void ADXOlFormsManagerError_EventHandler(object sender, ErrorEventArgs args);

    public class ErrorEventArgs : EventArgs
    {
        public ErrorEventArgs(Exception exception) => Exception = exception;
        public Exception Exception { get; }
        public bool Handled { get; set; }
    }

    public enum ADXOlExplorerLayout
    {
        Unknown = 0,
        FolderView = 1,
        WebViewPane = 2,
        FolderList = 3,
        BottomNavigationPane = 4,
        ReadingPane = 5
    }

    [Flags]
    public enum ADXOlExplorerItemTypes
    {
        olNone = 0,
        olPublicFolder = 1,
        olPublicFolderAll = 2,
        olPublicMailFolderItem = 4,
        olPrivateMailFolderItem = 8,
        olTypeMailFolderItem = 16
    }

    public enum ADXOlCachingStrategy
    {
        None = 0,
        OneInstanceForAllFolders = 1
    }

    public enum ADXRegionBorderStyle
    {
        None = 0,
        Single = 1
    }

    [Flags]
    public enum EmbeddedFormStates
    {
        None = 0,
        Visible = 1,
        Active = 2,
        Docked = 4
    }

    public class ADXDPIChangedEventArgs : EventArgs
    {
        public ADXDPIChangedEventArgs(int dpi) => DPI = dpi;
        public int DPI { get; }
    }

    public class ADXForm : Form
    {
        /// <summary>The add-in module that owns the form (its own class, so the form reaches its members late-bound).</summary>
        public object AddinModule { get; internal set; }
        public ADXOlFormsManager FormsManager { get; internal set; }
        public bool Active { get; internal set; }
        public IntPtr CurrentOutlookWindowHandle => IntPtr.Zero;
        protected virtual bool EnableHeader { get; set; } = true;

        public event EventHandler ADXAfterFormShow;
        public event EventHandler<ADXDPIChangedEventArgs> ADXDPIChanged;

        internal void RaiseAfterFormShow() => ADXAfterFormShow?.Invoke(this, EventArgs.Empty);
        internal void RaiseDpiChanged(int dpi) => ADXDPIChanged?.Invoke(this, new ADXDPIChangedEventArgs(dpi));
    }

    public class ADXOlForm : ADXForm
    {
        internal ADXOlFormsCollectionItem FormsCollectionItem { get; set; }
    }

    public class ADXOlFormsCollection : Collection<ADXOlFormsCollectionItem>
    {
        private readonly ADXOlFormsManager _owner;
        internal ADXOlFormsCollection(ADXOlFormsManager owner) => _owner = owner;

        protected override void InsertItem(int index, ADXOlFormsCollectionItem item)
        {
            item.Manager = _owner;
            base.InsertItem(index, item);
        }
    }

    public class ADXOlFormsManager : Component, IADXConnectable
    {
        public ADXOlFormsManager() => Items = new ADXOlFormsCollection(this);
        public ADXOlFormsManager(IContainer container) : this() => container?.Add(this);

        public ADXOlFormsCollection Items { get; }
        public ADXAddinModule Owner { get; private set; }

        public event EventHandler OnInitialize;
        public event ADXOlFormsManagerError_EventHandler OnError;

        public void SetOwner(ADXAddinModule owner) => Owner = owner;

        public void Connect(ADXAddinModule module)
        {
            Owner = Owner ?? module;
            OnInitialize?.Invoke(this, EventArgs.Empty);
        }

        public void Disconnect()
        {
            foreach (var item in Items.ToList())
                item.CloseForms();
        }

        /// <summary>The explorer shows a folder (its FullFolderPath and Name): each enabled item that applies shows its form.</summary>
        public void ApplyTo(string folderPath, string folderName)
        {
            foreach (var item in Items.ToList())
            {
                try
                {
                    item.ApplyTo(folderPath, folderName);
                }
                catch (Exception ex)
                {
                    var e = new ErrorEventArgs(ex);
                    OnError?.Invoke(this, e);
                    if (!e.Handled)
                        throw;
                }
            }
        }
    }

    public class ADXOlFormsCollectionItem : Component
    {
        private readonly List<ADXOlForm> _forms = new List<ADXOlForm>();
        private ADXOlForm _current;

        public ADXOlFormsCollectionItem() { }
        public ADXOlFormsCollectionItem(IContainer container) => container?.Add(this);

        internal ADXOlFormsManager Manager { get; set; }

        public string FormClassName { get; set; }
        public string FolderName { get; set; }
        public List<string> FolderNames { get; } = new List<string>();
        public ADXOlExplorerLayout ExplorerLayout { get; set; }
        public ADXOlExplorerItemTypes ExplorerItemTypes { get; set; }
        public ADXOlCachingStrategy Cached { get; set; }
        public ADXRegionBorderStyle RegionBorder { get; set; }
        public bool AlwaysShowHeader { get; set; }
        public bool UseOfficeThemeForBackground { get; set; }
        public bool IsHiddenStateAllowed { get; set; }
        public bool Enabled { get; set; } = true;

        public int FormInstanceCount => _forms.Count;
        public ADXOlForm FormInstances(int index) => _forms[index];

        public ADXOlForm GetCurrentForm() => _current;

        public ADXOlForm GetCurrentForm(EmbeddedFormStates states) =>
            _current != null && (!states.HasFlag(EmbeddedFormStates.Visible) || _current.Visible) ? _current : null;

        internal void ApplyTo(string folderPath, string folderName)
        {
            bool applies = Enabled && !string.IsNullOrEmpty(FormClassName) &&
                (ExplorerItemTypes != ADXOlExplorerItemTypes.olNone ||
                 FolderNames.Contains(folderPath, StringComparer.OrdinalIgnoreCase) ||
                 (!string.IsNullOrEmpty(FolderName) && string.Equals(FolderName, folderName, StringComparison.OrdinalIgnoreCase)));
            if (!applies)
            {
                if (_current != null)
                    _current.Visible = false;
                return;
            }
            if (_current == null || (Cached == ADXOlCachingStrategy.None && _current.IsDisposed))
                _current = CreateForm();
            _current.Visible = true;
            _current.Active = true;
            _current.RaiseAfterFormShow();
        }

        private ADXOlForm CreateForm()
        {
            var type = AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(FormClassName, false)).FirstOrDefault(t => t != null)
                ?? throw new TypeLoadException("Form class not found: " + FormClassName);
            var form = (ADXOlForm)Activator.CreateInstance(type);
            form.FormsCollectionItem = this;
            form.FormsManager = Manager;
            form.AddinModule = Manager?.Owner ?? ADXAddinModule.CurrentInstance;
            _forms.Add(form);
            return form;
        }

        internal void CloseForms()
        {
            foreach (var form in _forms)
                form.Dispose();
            _forms.Clear();
            _current = null;
        }
    }
}
