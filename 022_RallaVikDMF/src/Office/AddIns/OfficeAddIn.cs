using System;
using System.Runtime.InteropServices;
using DMFUtilities;
using Extensibility;
using Microsoft.Office.Core;
using RallaVik.DMF.WPFExtensions;

namespace RallaVik.DMF.Office.AddIns
{
    /// <summary>
    /// The COM add-in of one Office application: when Office connects it, it starts DMF in the Office process and
    /// hands out the application's automation service as its COMAddIn Object (what 018's CreateNewDocument and
    /// customer VSTO add-ins call); disconnecting disposes the service.
    /// </summary>
    [ComVisible(false)]
    public abstract class OfficeAddIn : IDTExtensibility2
    {
        private IDisposable _service;

        /// <summary>The automation service for the Office application, with the manager it owns.</summary>
        protected abstract IDisposable CreateService(object application);

        public void OnConnection(object Application, ext_ConnectMode ConnectMode, object AddInInst, ref Array custom)
        {
            try
            {
                InitialiseDmfApplication();
            }
            catch (Exception ex)
            {
                // A host without the WPF run time (the stand-in Office under Mono) gets no dialogs; the service is
                // handed out all the same.
                Trace.WriteError(ex);
            }
            _service = CreateService(Application);
            ((COMAddIn)AddInInst).Object = _service;
        }

        public void OnDisconnection(ext_DisconnectMode RemoveMode, ref Array custom)
        {
            _service?.Dispose();
            _service = null;
        }

        public void OnAddInsUpdate(ref Array custom)
        {
        }

        public void OnStartupComplete(ref Array custom)
        {
        }

        public void OnBeginShutdown(ref Array custom)
        {
        }

        private static void InitialiseDmfApplication()
        {
            DMFApplication.Initialise();
        }
    }
}
