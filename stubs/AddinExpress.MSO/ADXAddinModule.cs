// Stand-in for AddinExpress.MSO.ADXAddinModule (Add-in Express, not served here): the add-in module. Office connects
// it through IDTExtensibility2; it then raises AddinInitialize, the ribbon events (OnRibbonBeforeCreate,
// OnRibbonBeforeLoad with the ribbon XML built from its ribbon components, OnRibbonLoaded), initialises its forms
// managers, connects its Outlook event components, and raises AddinStartupComplete and AddinBeginShutdown.
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using Extensibility;
using Microsoft.Win32;

namespace AddinExpress.MSO
{
    public delegate void ADXError_EventHandler(ADXErrorEventArgs e);
    public delegate void ADXRibbonBeforeCreate_EventHandler(object sender, string ribbonId);
    public delegate void ADXRibbonBeforeLoad_EventHandler(object sender, ADXRibbonBeforeLoadEventArgs e);
    public delegate void ADXRibbonLoaded_EventHandler(object sender, IRibbonUI ribbon);
    public delegate void ADXOfficeColorSchemeChanged_EventHandler(object sender, OfficeColorScheme theme);

    /// <summary>Something a module connects when Office connects the module (forms managers, Outlook events).</summary>
    public interface IADXConnectable
    {
        void Connect(ADXAddinModule module);
        void Disconnect();
    }

    public class ADXAddinModule : Component, IDTExtensibility2
    {
        /// <summary>The Outlook ribbon the module's ribbon XML is built for when it is connected to an explorer.</summary>
        public const string ExplorerRibbonId = "Microsoft.Outlook.Explorer";

        public ADXAddinModule()
        {
            CurrentInstance = this;
        }

        public static ADXAddinModule CurrentInstance { get; private set; }

        /// <summary>The host's Application object, set when Office connects the module.</summary>
        public object HostApplication { get; private set; }

        /// <summary>The host's major version (16 for "16.0.0.0"), 0 while no host is connected.</summary>
        public int HostMajorVersion
        {
            get
            {
                var version = HostApplication?.GetType().GetProperty("Version")?.GetValue(HostApplication) as string;
                return int.TryParse(version?.Split('.')[0], out int major) ? major : 0;
            }
        }

        public string AddinName { get; set; }
        public string Namespace { get; set; }
        public ADXOfficeHostApp SupportedApps { get; set; }
        public bool HandleShortcuts { get; set; }
        public OutlookShutdownBehavior OutlookShutdownBehavior { get; set; }
        public OfficeColorScheme OfficeColorScheme { get; set; }

        /// <summary>The ribbon XML given to Office (after OnRibbonBeforeLoad), by ribbon id.</summary>
        public System.Collections.Generic.Dictionary<string, string> RibbonXml { get; } = new System.Collections.Generic.Dictionary<string, string>();

        public event EventHandler AddinInitialize;
        public event EventHandler AddinStartupComplete;
        public event EventHandler AddinBeginShutdown;
        public event ADXError_EventHandler OnError;
        public event ADXRibbonBeforeCreate_EventHandler OnRibbonBeforeCreate;
        public event ADXRibbonBeforeLoad_EventHandler OnRibbonBeforeLoad;
        public event ADXRibbonLoaded_EventHandler OnRibbonLoaded;
        public event ADXOfficeColorSchemeChanged_EventHandler OfficeColorSchemeChanged;

        public virtual IContainer GetContainer() => Container;

        public virtual void UninstallControls()
        {
        }

        /// <summary>No windows here: there is no window handle to give.</summary>
        public IntPtr GetOutlookWindowHandle(object window) => IntPtr.Zero;

        /// <summary>Registers the module as an Outlook add-in (HKCU\Software\Microsoft\Office\Outlook\Addins\ProgId).</summary>
        public static void ADXRegister(Type t)
        {
            using (var key = Registry.CurrentUser.CreateSubKey(AddinsKey(t)))
            {
                key.SetValue("FriendlyName", t.FullName);
                key.SetValue("LoadBehavior", 3, RegistryValueKind.DWord);
            }
        }

        public static void ADXUnregister(Type t) => Registry.CurrentUser.DeleteSubKeyTree(AddinsKey(t), false);

        public static string GetProgId(Type t) =>
            t.GetCustomAttributes(typeof(ProgIdAttribute), false).Cast<ProgIdAttribute>().FirstOrDefault()?.Value ?? t.FullName;

        private static string AddinsKey(Type t) => @"Software\Microsoft\Office\Outlook\Addins\" + GetProgId(t);

        /// <summary>Changes the Office theme, as Office does when the user picks another one.</summary>
        public void ChangeOfficeColorScheme(OfficeColorScheme theme)
        {
            OfficeColorScheme = theme;
            Raise(() => OfficeColorSchemeChanged?.Invoke(this, theme));
        }

        public void OnConnection(object Application, ext_ConnectMode ConnectMode, object AddInInst, ref Array custom)
        {
            CurrentInstance = this;
            HostApplication = Application;
            // The module is the COM add-in's Object: other processes reach it through the host's COMAddIns.
            if (AddInInst is Microsoft.Office.Core.COMAddIn comAddIn && comAddIn.Object == null)
                comAddIn.Object = this;
            Raise(() => AddinInitialize?.Invoke(this, EventArgs.Empty));
            LoadRibbon(ExplorerRibbonId);
            foreach (var part in Parts<IADXConnectable>())
                Raise(() => part.Connect(this));
            // Connected after Office started: Office sends no OnStartupComplete, so the module completes its start here.
            if (ConnectMode != ext_ConnectMode.ext_cm_Startup)
                OnStartupComplete(ref custom);
        }

        public void OnStartupComplete(ref Array custom) => Raise(() => AddinStartupComplete?.Invoke(this, EventArgs.Empty));

        public void OnBeginShutdown(ref Array custom) => Raise(() => AddinBeginShutdown?.Invoke(this, EventArgs.Empty));

        public void OnDisconnection(ext_DisconnectMode RemoveMode, ref Array custom)
        {
            foreach (var part in Parts<IADXConnectable>())
                Raise(part.Disconnect);
            HostApplication = null;
        }

        public void OnAddInsUpdate(ref Array custom)
        {
        }

        /// <summary>Loads one Office ribbon: the module may rewrite its XML before Office reads it.</summary>
        public void LoadRibbon(string ribbonId)
        {
            Raise(() => OnRibbonBeforeCreate?.Invoke(this, ribbonId));
            var e = new ADXRibbonBeforeLoadEventArgs(ribbonId, RibbonXmlBuilder.Build(Parts<ADXRibbonComponent>()));
            Raise(() => OnRibbonBeforeLoad?.Invoke(this, e));
            RibbonXml[ribbonId] = e.Xml;
            Raise(() => OnRibbonLoaded?.Invoke(this, new ADXRibbonUI()));
        }

        internal System.Collections.Generic.IEnumerable<T> Parts<T>() =>
            GetContainer()?.Components.OfType<T>().ToList() ?? Enumerable.Empty<T>();

        /// <summary>Runs a handler of the add-in; what it throws goes to OnError, as Add-in Express does.</summary>
        internal void Raise(Action handler)
        {
            try
            {
                handler();
            }
            catch (Exception ex)
            {
                var e = new ADXErrorEventArgs(ex);
                OnError?.Invoke(e);
                if (!e.Handled)
                    Console.Error.WriteLine("Add-in Express: " + ex);
            }
        }
    }

    public class ADXErrorEventArgs : EventArgs
    {
        public ADXErrorEventArgs(Exception error) => ADXError = error;
        public Exception ADXError { get; }
        public bool Handled { get; set; }
    }

    public class ADXRibbonBeforeLoadEventArgs : EventArgs
    {
        public ADXRibbonBeforeLoadEventArgs(string ribbonId, string xml)
        {
            RibbonId = ribbonId;
            Xml = xml;
        }

        public string RibbonId { get; }
        public string Xml { get; set; }
    }

    public enum ADXOfficeHostApp
    {
        ohaExcel = 1,
        ohaWord = 2,
        ohaOutlook = 4,
        ohaPowerPoint = 8
    }

    public enum OutlookShutdownBehavior
    {
        Default = 0,
        FastShutdown = 1
    }

    public enum OfficeColorScheme
    {
        msoOfficeThemeColorSchemeUnknown = -1,
        msoOfficeThemeColorSchemeColorful = 0,
        msoOfficeThemeColorSchemeDarkGray = 3,
        msoOfficeThemeColorSchemeBlack = 4,
        msoOfficeThemeColorSchemeWhite = 5,
        msoOfficeThemeColorSchemeDefault = 6
    }
}
