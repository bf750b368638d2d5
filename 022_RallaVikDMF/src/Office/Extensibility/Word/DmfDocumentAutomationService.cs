/*
 * Declares the COM contract for a Word save and open service, built the same way as the PowerPoint
 * one but typed on Word's Document. It has a dual interface of dialog and save calls, two
 * delegates, a dispatch-only events interface, a bridge interface that turns those dispatch calls
 * into .NET events, and a coclass interface. The coclass interface shares the dual interface's
 * GUID and names DmfDocumentAutomationServiceClass, so new DmfDocumentAutomationService() gives
 * one reference with both the methods and the events.
 */
using log4net;

using RallaVik.DMF.Office.Extensibility;
using RallaVik.DMF.Office.Extensibility.Word;

using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;

using System;
using System.Collections;
using System.ComponentModel;
using System.Runtime.InteropServices;

using Point = System.Drawing.Point;
using Shape = Microsoft.Office.Interop.Word.Shape;

namespace RallaVik.DMF.Office.Extensibility.Word
{
    /// <summary> IDmfDocumentAutomationService Interface.
    /// </summary>
    [ComImport]
    [Guid("F1F46AB7-99AE-41CC-8375-882BD764401C")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IDmfDocumentAutomationService
    {

        /// <summary>
        /// Obsolete with EditorBrowsable Never: still callable, but hidden from IntelliSense and
        /// flagged with a warning.
        /// </summary>
        [Obsolete]
        [EditorBrowsable(EditorBrowsableState.Never)]
        bool ShowSaveAsDialog();
        bool ShowOpenDialog();

        bool ShowOpenDialogWithLocation(Uri location, bool isRecentLocation = false);

        /// <summary>
        /// Unlike the PowerPoint service, the caller chooses what kind of content to insert.
        /// </summary>
        void ShowInsertDialog(InsertType insertType);

        /// <summary>
        /// [In] on the ref properties table limits marshalling to the caller-to-callee direction.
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
        /// Void return: tcs, null by default, is the only way this signature can report an outcome.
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
    /// Matches DocumentBeforeDmfSave, including cancel passed by ref, so a handler can write it.
    /// </summary>
    [Guid("AF3058A1-7008-4DD2-94B9-D8C0D2E0B1D1")]
    [ComVisible(false)]
    public delegate void DmfDocumentAutomationEventHandler(Document doc, ref Boolean cancel);
    /// <summary>
    /// Matches DocumentAfterDmfSave; success arrives as a plain value.
    /// </summary>
    [Guid("AA294C17-2D0E-48F9-94CC-6A34FA24FE7D")]
    [ComVisible(false)]
    public delegate void DmfDocumentAutomationCompletedEventHandler(Document doc, Boolean success);
    [ComImport]
    [Guid("221672D9-CC73-4CDF-AE6E-3FE497A12159")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComVisible(true)]

    public interface IDmfDocumentAutomationServiceEvents
    {
        /// <summary>
        /// cancel is [In, Out], so whatever a handler sets is carried back to the code that raised
        /// the event.
        /// </summary>
        [DispId(1)]
        void DocumentBeforeDmfSave(
            [In] Document doc,
            [In, Out] ref Boolean cancel);

        [DispId(2)]
        void DocumentAfterDmfSave(
            [In] Document doc,
            [In] Boolean success);
    }
    /// <summary>
    /// The events declared here use the delegates above, whose signatures must match the same-named
    /// methods of IDmfDocumentAutomationServiceEvents.
    /// </summary>
    [ComImport]
    [Guid("221672D9-CC73-4CDF-AE6E-3FE497A12159")]
    [ComEventInterface(
        typeof(IDmfDocumentAutomationServiceEvents),
        typeof(IDmfDocumentAutomationServiceEvents))]
    [ComVisible(false)]
    public interface IDmfDocumentAutomationService_Events
    {
        event DmfDocumentAutomationEventHandler DocumentBeforeDmfSave;

        event DmfDocumentAutomationCompletedEventHandler DocumentAfterDmfSave;
    }
    /// <summary>
    /// The coclass interface of DmfDocumentAutomationServiceClass: its default interface and its events.
    /// </summary>
    [ComImport]
    [Guid("F1F46AB7-99AE-41CC-8375-882BD764401C")]
    [CoClass(typeof(DmfDocumentAutomationServiceClass))]
    public interface DmfDocumentAutomationService : IDmfDocumentAutomationService, IDmfDocumentAutomationService_Events
    {
    }
}
