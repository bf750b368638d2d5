// Stand-in for Microsoft.Office.Core.COMAddIns / COMAddIn (Office interop, not served here).
using System;
using System.Collections;
using System.Collections.Generic;
using Extensibility;

namespace Microsoft.Office.Core
{
    public interface COMAddIns : IEnumerable
    {
    }

    public interface COMAddIn
    {
        string ProgId { get; }
        object Object { get; set; }
        bool Connect { get; set; }
    }

    /// <summary>In memory: the add-ins a stand-in application has loaded.</summary>
    public class COMAddInsClass : List<object>, COMAddIns
    {
    }

    /// <summary>
    /// In memory: an add-in registered with a stand-in application under its ProgId. As in Office, connecting it
    /// calls its OnConnection with the application and this COMAddIn (whose Object the add-in may set); disconnecting
    /// calls its OnDisconnection.
    /// </summary>
    public class COMAddInClass : COMAddIn
    {
        private readonly IDTExtensibility2 _addIn;
        private readonly object _application;
        private bool _connect;

        public COMAddInClass(string progId, IDTExtensibility2 addIn, object application)
        {
            ProgId = progId;
            _addIn = addIn;
            _application = application;
        }

        public string ProgId { get; }

        public object Object { get; set; }

        public bool Connect
        {
            get => _connect;
            set
            {
                if (value == _connect)
                    return;
                Array custom = new object[0];
                if (value)
                    _addIn.OnConnection(_application, ext_ConnectMode.ext_cm_AfterStartup, this, ref custom);
                else
                    _addIn.OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, ref custom);
                _connect = value;
            }
        }
    }
}
