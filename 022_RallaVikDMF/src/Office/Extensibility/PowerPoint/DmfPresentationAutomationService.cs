/*
 * Declares the COM contract for a PowerPoint save and open service: a dual interface of dialog and
 * save calls, a dispatch-only events interface, a bridge interface that exposes those events as
 * .NET events, and a coclass interface joining them. The coclass interface carries the same GUID
 * as the dual interface and names DmfPresentationAutomationServiceClass, so new
 * DmfPresentationAutomationService() yields one reference with both the methods and the events.
 */
using log4net;

using RallaVik.DMF.Office.Extensibility;
using RallaVik.DMF.Office.Extensibility.PowerPoint;

using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

using System;
using System.Collections;
using System.ComponentModel;
using System.Runtime.InteropServices;
using Point = System.Drawing.Point;
using Shape = Microsoft.Office.Interop.PowerPoint.Shape;

namespace RallaVik.DMF.Office.Extensibility.PowerPoint
{
    /// <summary> IDmfPresentationAutomationService Interface.
    /// </summary>
    [ComImport]
    [Guid("76A71798-20DB-4DAF-83AA-6B5497CE4434")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IDmfPresentationAutomationService
    {
        /// <summary>
        /// Obsolete and hidden from IntelliSense, so existing callers still compile but get a
        /// warning.
        /// </summary>
        [Obsolete]
        [EditorBrowsable(EditorBrowsableState.Never)]
        bool ShowSaveAsDialog();
        bool ShowOpenDialog();
        bool ShowOpenDialogWithLocation(Uri location, bool isRecentLocation = false);
        /// <summary>
        /// Unlike the Word service, this takes no insert type.
        /// </summary>
        void ShowInsertDialog();
        /// <summary>
        /// The properties table goes by ref but is marked [In], so marshalling runs only from
        /// caller to callee.
        /// </summary>
        [Obsolete]
        [EditorBrowsable(EditorBrowsableState.Never)]
        bool SaveAs(
            [In] ref System.Collections.Hashtable properties,
            string path = null,
            bool suppressProfiling = false,
            bool isRecentLocation = false);
        [Obsolete]
        [EditorBrowsable(EditorBrowsableState.Never)]
        bool SaveAsWithProperties(
            [In] ref Hashtable properties,
            [In] string path = null,
            [In] bool isRecentLocation = false,
            [In] bool hideProperties = false);

        /// <summary>
        /// Returns void, so any result can only come back through tcs, which defaults to null.
        /// </summary>
        void ShowSaveAsDialogAsync(IRemoteTaskCompletionSource tcs = null);

        void SaveAsAsync(
            [In] ref System.Collections.Hashtable properties,
            string path = null,
            bool suppressProfiling = false,
            bool isRecentLocation = false,
            IRemoteTaskCompletionSource tcs = null);

        void SaveAsWithPropertiesAsync(
            [In] ref Hashtable properties,
            [In] string path = null,
            [In] bool isRecentLocation = false,
            [In] bool hideProperties = false,
            IRemoteTaskCompletionSource tcs = null);

        RallaVik.DMF.Extensibility.Office.IDmfApplication DmfApplication { get; }
    }
    /// <summary>
    /// Dispatch-only source interface: clients bind by DispId, so 1 and 2 must stay fixed for each
    /// call to reach the right handler.
    /// </summary>
    [ComImport]
    [Guid("C9ECD89F-A695-43CC-A21A-33CE7B8427E1")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComVisible(true)]
    public interface IDmfPresentationAutomationServiceEvents
    {
        /// <summary>
        /// cancel is [In, Out], so a value a handler assigns is marshalled back to the code that
        /// raised the event.
        /// </summary>
        [DispId(1)]
        void PresentationBeforeDmfSave(
            [In] Presentation pres,
            [In, Out] ref bool cancel);

        [DispId(2)]
        void PresentationAfterDmfSave(
            [In] Presentation pres,
            [In] bool success);
    }
    /// <summary>
    /// Each event's delegate must match the signature of the same-named method on
    /// IDmfPresentationAutomationServiceEvents.
    /// </summary>
    [ComImport]
    [Guid("F42FA441-242E-4798-9047-2006A123E7D3")]
    [ComEventInterface(
        typeof(IDmfPresentationAutomationServiceEvents),
        typeof(IDmfPresentationAutomationServiceEvents))]
    [ComVisible(false)]
    public interface IDmfPresentationAutomationService_Events
    {
        event DmfPresentationAutomationEventHandler PresentationBeforeDmfSave;

        event DmfPresentationAutomationCompletedEventHandler PresentationAfterDmfSave;
    }
    /// <summary>
    /// The coclass interface of DmfPresentationAutomationServiceClass: its default interface and its events.
    /// </summary>
    [ComImport]
    [Guid("76A71798-20DB-4DAF-83AA-6B5497CE4434")]
    [CoClass(typeof(DmfPresentationAutomationServiceClass))]
    public interface DmfPresentationAutomationService : IDmfPresentationAutomationService, IDmfPresentationAutomationService_Events
    {
    }
}
