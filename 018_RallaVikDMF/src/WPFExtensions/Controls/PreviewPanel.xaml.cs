/*
 * Shows a preview of a selected document or email inside a WPF panel, choosing between a web
 * frame, a paged XPS document and a single rendered image. A public LoadPreview or LoadFilePreview
 * call first cancels the previous load through a SerialDisposable. It then runs the work on a
 * background task that waits on a one-slot semaphore, so loads run one at a time. LoadPreviewTask
 * picks a strategy by file type and server kind, fetching bytes through service clients and
 * converting them locally with the Aspose libraries when needed. Each result is handed to the UI
 * thread through DispatcherInvoke, which resets the panel before setting DocumentSource, page
 * counts, attachments and DisplayType.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reactive.Disposables;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Navigation;
using System.Windows.Threading;
using System.Windows.Xps.Packaging;
using Aspose.Email;
using Aspose.Pdf.Devices;
using DMFUtilities;
using Microsoft.CSharp.RuntimeBinder;
using Microsoft.VisualBasic;
using Microsoft.Web.WebView2.Core;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using Bitmap = System.Drawing.Bitmap;
using Graphics = System.Drawing.Graphics;
using GraphicsUnit = System.Drawing.GraphicsUnit;
using Rectangle = System.Drawing.Rectangle;
using Resolution = Aspose.Pdf.Devices.Resolution;
using SaveFormat = Aspose.Words.SaveFormat;

namespace RallaVik.DMF.WPFExtensions.Controls;

/// <summary>
///     Interaction logic for PreviewPanel.xaml
/// </summary>
public sealed partial class PreviewPanel : INotifyPropertyChanged, IDisposable
{
    #region Private Class

    /// <summary>
    /// Owns the single temporary .xps file behind the current XPS preview. Each GetDocumentSource
    /// call closes and deletes the previous file before writing a new one, so at most one such file
    /// is held open at a time. Clear and Dispose close and delete through the same
    /// CloseOpenDocument path.
    /// </summary>
    private sealed class XpsDocumentSource : IDisposable
    {
        /// <summary>
        /// Folder the temporary .xps files are written to, read once when the instance is created.
        /// </summary>
        private readonly string _appDataPath = WindowsUtils.TempLocation();
        /// <summary>
        /// Guid.Empty means no temporary file is recorded; CloseOpenDocument treats it as the first
        /// sign that there is nothing to delete.
        /// </summary>
        private Guid _currentPreviewFileGuid = Guid.Empty;
        private bool _disposed;
        private XpsDocument _document;
        /// <summary>
        /// Tracks whether _document still needs Close, so CloseOpenDocument does not close the same
        /// document twice.
        /// </summary>
        private bool _documentOpen;
        private string _documentTempPath;

        /// <summary>
        /// Writes data to a fresh temp file, opens it read-only as an XpsDocument and returns its
        /// fixed document sequence for the viewer. The previous document is closed and deleted
        /// first, so the returned source stays usable only until the next call, Clear or Dispose.
        /// </summary>
        public IDocumentPaginatorSource GetDocumentSource(byte[] data)
        {
            CloseOpenDocument();

            string filePath;
            Guid newGuid;

            //Ensure a unique name.
            // ReSharper disable once LoopVariableIsNeverChangedInsideLoop
            while (true)
            {
                // A new GUID is drawn until no file with that name exists, so an existing file in
                // the temp folder is never overwritten.
                newGuid = Guid.NewGuid();
                filePath = Path.Combine(_appDataPath, string.Format("{0}.xps", newGuid));

                if (File.Exists(filePath) == false)
                    break;
            }

            // The file must exist on disk before XpsDocument can open it by path; WriteAllBytes
            // creates it.
            File.WriteAllBytes(filePath, data);

            // The GUID and path are recorded before opening, so if opening throws, the written
            // file can still be deleted by the next CloseOpenDocument.
            _currentPreviewFileGuid = newGuid;
            _documentTempPath = filePath;
            _document = new XpsDocument(Path.Combine(WindowsUtils.TempLocation(), _documentTempPath),
                FileAccess.Read);
            _documentOpen = true;

            return _document.GetFixedDocumentSequence();
        }

        /// <summary>
        /// Closes and deletes the current document unless the source is already disposed; after
        /// Dispose it does nothing.
        /// </summary>
        public void Clear()
        {
            if (_disposed)
                return;

            CloseOpenDocument();
        }

        /// <summary>
        /// Closes the open document, then deletes its temp file only when a GUID and a non-blank
        /// path are recorded and the file still exists. The record is wiped only after a successful
        /// delete, so a file that could not be deleted is tried again on the next call.
        /// </summary>
        private void CloseOpenDocument()
        {
            if (_documentOpen)
                _document?.Close();

            _documentOpen = false;

            if (_currentPreviewFileGuid == Guid.Empty)
                return;
            if (string.IsNullOrWhiteSpace(_documentTempPath))
                return;
            if (File.Exists(_documentTempPath) == false)
                return;

            try
            {
                File.Delete(_documentTempPath);
                _currentPreviewFileGuid = Guid.Empty;
                _documentTempPath = string.Empty;
            }
            catch (Exception ex)
            {
                // A failed delete is logged as a warning instead of thrown, so clearing or
                // replacing the preview does not fail on cleanup.
                Trace.WriteWarning(string.Format("Could not delete preview file \"{0}\" Exception:{1}",
                    _documentTempPath, ex));
            }
        }

        /// <summary>
        /// Marks the source disposed once. Only the explicit Dispose path closes the document and
        /// deletes the file; the finalizer path only sets the flag.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (_disposed) return;
            _disposed = true;
            if (disposing)
                CloseOpenDocument();
        }

        /// <summary>
        ///     Release the memory.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Passes false, so no document or file work is done from the finalizer.
        /// </summary>
        ~XpsDocumentSource() { Dispose(false); }
    }

    /// <summary>
    /// Carries the header fields and attachment list read from an email by GetEmailHeaderInfo. An
    /// instance made with new has an empty Attachments list and null strings.
    /// </summary>
    private sealed class EmailHeaderInfo
    {
        public List<PreviewAttachmentDetails> Attachments { get; } = [];
        public string To { get; set; }
        public string CC { get; set; }
        public string From { get; set; }
        public string FromAddress { get; set; }
        public string Subject { get; set; }
        public DateTime Date { get; set; }
    }

    #endregion

    #region DependencyProperties

    /// <summary>
    /// Bubbling routed event raised by PrintCommandBinding_Executed, so handlers on ancestor
    /// elements receive it.
    /// </summary>
    public static readonly RoutedEvent PrintPreviewItem =
        EventManager.RegisterRoutedEvent(
            "PrintPreviewItem",
            RoutingStrategy.Bubble,
            typeof(RoutedEventHandler),
            typeof(PreviewPanel));

    /// <summary>
    /// Registered without metadata, so it defaults to false. Changes are turned into a
    /// PagePaddingColumnWidth notification by the OnPropertyChanged override at the end of the
    /// class.
    /// </summary>
    public static readonly DependencyProperty PadPagingControlProperty =
        DependencyProperty.Register(nameof(PadPagingControl), typeof(bool), typeof(PreviewPanel));

    public bool PadPagingControl
    {
        set => SetValue(PadPagingControlProperty, value);
        get => (bool)GetValue(PadPagingControlProperty);
    }

    #endregion

    #region Public Properties

    /// <summary>
    /// Setting the page also raises PageLabel, since the label is computed from CurrentPage and
    /// TotalPages and has no setter of its own.
    /// </summary>
    public int CurrentPage
    {
        get => _currentPage;
        set
        {
            _currentPage = value;
            OnPropertyChanged();
            OnPropertyChanged(nameof(PageLabel));
        }
    }

    /// <summary>
    /// Zero means no paged document is shown: PageLabel is then empty and MoveNext cannot execute.
    /// </summary>
    public int TotalPages
    {
        get => _totalPage;
        set
        {
            _totalPage = value; 
            OnPropertyChanged();
            OnPropertyChanged(nameof(PageLabel));
        }
    }

    /// <summary>
    /// With CurrentPage 2 and TotalPages 5 the label is 2, then the text returned by
    /// DMFLanguageCentre.P118_of(), then 5, separated by spaces.
    /// </summary>
    public string PageLabel => TotalPages > 0
        ? string.Format("{0} {1} {2}", CurrentPage, DMFLanguageCentre.P118_of(), TotalPages)
        : string.Empty;

    public string ErrorText => DMFLanguageCentre._NoPreviewAvailable();

    /// <summary>
    /// Only the load and clear paths in this class switch the view mode; the setter raises
    /// PropertyChanged for bindings.
    /// </summary>
    public PreviewDisplayType DisplayType
    {
        get => _displayType;
        private set
        {
            _displayType = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Created on first access and hooked to XpsAttachmentsOnCollectionChanged, so every later Add,
    /// Remove or Clear raises HasAttachments, and callers never get null.
    /// </summary>
    public ObservableCollection<PreviewAttachmentDetails> Attachments
    {
        get
        {
            if (_attachments != null)
            {
                return _attachments;
            }

            _attachments = [];
            _attachments.CollectionChanged += XpsAttachmentsOnCollectionChanged;

            return _attachments;
        }
    }

    /// <summary>
    /// Recomputed on every read; its change notification comes from the collection handler, not
    /// from a setter.
    /// </summary>
    public bool HasAttachments => Attachments.Count > 0;

    public IDocumentPaginatorSource DocumentSource
    {
        get => _documentSource;
        set
        {
            _documentSource = value;
            OnPropertyChanged();
        }
    }

    public Visibility MessagePanelVisibility
    {
        get => _messagePanelVisibility;
        set
        {
            _messagePanelVisibility = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// 250 when PadPagingControl is true, otherwise 0.
    /// </summary>
    public double PagePaddingColumnWidth => PadPagingControl ? 250D : 0D;

    /// <summary>
    /// A null value, whether set or never assigned, falls back to the localized
    /// DMFLanguageCentre._PreviewNotFullyAvailable text, so the getter does not return null.
    /// </summary>
    public string MessagePanelText
    {
        get => _messagePanelText ?? (_messagePanelText = DMFLanguageCentre._PreviewNotFullyAvailable());
        set
        {
            _messagePanelText = value ?? DMFLanguageCentre._PreviewNotFullyAvailable(); 
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// The item whose preview was last requested through the private LoadPreview. It is set to null
    /// for folders, and the paging and attachment handlers read it to know which file to act on.
    /// </summary>
    public FileListItem CurrentItem { get; private set; }

    #endregion

    #region Private Variables

    /// <summary>
    /// Starts at 1, matching the first-page default used by LoadPreview(FileListItem) and
    /// ClearPreview.
    /// </summary>
    private int _currentPage = 1;
    private int _totalPage;
    private PreviewDisplayType _displayType;
    private ObservableCollection<PreviewAttachmentDetails> _attachments;

    /// <summary>
    /// One source for the panel's lifetime; it replaces its temp file on each XPS load.
    /// </summary>
    private readonly XpsDocumentSource _xpsDocumentSource = new();
    private IDocumentPaginatorSource _documentSource;
    private Visibility _messagePanelVisibility = Visibility.Collapsed;
    private string _messagePanelText;

    /// <summary>
    /// Guards the one-time charset change in WebPreview_LoadCompleted together with
    /// _defaultCharSetSet.
    /// </summary>
    private readonly object _refreshLock = new();
    private bool _defaultCharSetSet;

    /// <summary>
    /// Holds the cancellation of the current load. Assigning a new CancellationDisposable disposes
    /// the previous one, which cancels the token of the load it replaced.
    /// </summary>
    private readonly SerialDisposable _loadPreviewSerialDisposable = new();

    /// <summary>
    /// One slot: background loads wait here so only one LoadPreview or LoadFilePreview body runs at
    /// a time. A cancelled load that is still waiting gives up without entering.
    /// </summary>
    private readonly SemaphoreSlim _semaphore = new(1);

    private bool _disposed;

    /// <summary>
    /// URLs of the last LoadFilePreview call, used by DownloadAttachmentToTempLocation when
    /// CurrentItem is null.
    /// </summary>
    private string _webUrl;
    private string _fileUrl;

    #endregion

    #region Constructor

    /// <summary>
    /// Sends navigation in the header browser to attachment opening, routes the preview browser's
    /// load to the charset change, and routes the viewer dispatcher's unhandled exceptions to the
    /// message panel. It then binds MovePrevious and MoveNext to page stepping.
    /// </summary>
    public PreviewPanel()
    {
        InitializeComponent();
        
        WebHeader.Navigating += WebHeader_Navigating;
        WebPreview.LoadCompleted += WebPreview_LoadCompleted;
        XpsViewer.Dispatcher.UnhandledException += Dispatcher_UnhandledException;

        var movePreviousCommandBinding = new CommandBinding();
        movePreviousCommandBinding.Executed += MovePrevious_Executed;
        movePreviousCommandBinding.CanExecute += MovePrevious_CanExecute;
        movePreviousCommandBinding.Command = ListDataCommands.MovePrevious;

        CommandBindings.Add(movePreviousCommandBinding);

        var moveNextCommandBinding = new CommandBinding();
        moveNextCommandBinding.Executed += MoveNextBinding_Executed;
        moveNextCommandBinding.CanExecute += MoveNextBinding_CanExecute;
        moveNextCommandBinding.Command = ListDataCommands.MoveNext;

        CommandBindings.Add(moveNextCommandBinding);
        // The colon and space are appended to the localized _DMF_Attachments resource.
        AttachmentsLabel.Content = $"{Application.Current.Resources["_DMF_Attachments"]}: ";
    }

    #endregion

    #region Public Methods

    /// <summary>
    /// Starts loading the given page of previewItem in the background and returns at once. The
    /// previous load is cancelled first, even when the file list is busy and the error pane is
    /// shown instead.
    /// </summary>
    public void LoadPreview(FileListItem previewItem, int page)
    {
        try
        {
            // A fresh source for each call. Its token is passed to Task.Run and through every step
            // of the load, which checks it between slow calls.
            var linkedTokenSource = new CancellationTokenSource();
            var cancellationDisposable = new CancellationDisposable(linkedTokenSource);
            _loadPreviewSerialDisposable.Disposable = cancellationDisposable;

            var cancelToken = linkedTokenSource.Token;

            if (IsFileListBusy())
            {
                LoadPreviewTaskError("An unexpected exception occurred loading the preview.");
                return;
            }
            
            // The task is not awaited, so errors inside it are handled by the private LoadPreview
            // overload rather than by the catch below.
            Task.Run(async () => await LoadPreview(previewItem, page, cancelToken), cancelToken);
        }
        catch (Exception ex)
        {
            // Reached when setting up the load throws; DisplayType is then set directly on the
            // calling thread.
            DisplayType = PreviewDisplayType.Error;
            Trace.WriteError($"Error starting preview retrieval. {ex}");
        }
    }

    /// <summary>
    /// Shows the first page.
    /// </summary>
    public void LoadPreview(FileListItem previewItem)
    {
        LoadPreview(previewItem, 1);
    }

    /// <summary>
    /// Loads a preview from raw URLs instead of a list item, always at page 1. The URLs are stored
    /// in _webUrl and _fileUrl only after the semaphore is taken, so a waiting load cannot
    /// overwrite the values of the one that is running.
    /// </summary>
    internal void LoadFilePreview(string webUrl, string fileUrl, string fileUniqueId)
    {
        try
        {
            var linkedTokenSource = new CancellationTokenSource();
            var cancellationDisposable = new CancellationDisposable(linkedTokenSource);
            _loadPreviewSerialDisposable.Disposable = cancellationDisposable;

            var cancelToken = linkedTokenSource.Token;

            if (IsFileListBusy())
            {
                LoadPreviewTaskError("An unexpected exception occurred loading the preview.");
                return;
            }
            
            Task.Run(async () =>
            {
                var acquired = false;
                try
                {
                    await _semaphore.WaitAsync(cancelToken);
                    acquired = true;
                    _webUrl = webUrl;
                    _fileUrl = fileUrl;
                    LoadPreviewTask(webUrl, fileUrl, fileUniqueId, 1, cancelToken);
                }
                catch (OperationCanceledException)
                {
                    //Ignore
                }
                catch (Exception ex)
                {
                    LoadPreviewTaskError($"Error starting preview retrieval. {ex}");
                }
                finally
                {
                    // Released only if WaitAsync succeeded. Releasing after a cancelled wait would
                    // raise the count above the single slot.
                    if (acquired)
                        _semaphore.Release();
                }
            }, cancelToken);
        }
        catch (Exception ex)
        {
            DisplayType = PreviewDisplayType.Error;
            Trace.WriteError($"Error starting preview retrieval. {ex}");
        }
    }


    /// <summary>
    /// Resets the panel to its empty state. It closes the XPS temp file, empties attachments and
    /// hides the message panel, then sets TotalPages 0, CurrentPage 1 and DisplayType None. It
    /// touches bound properties and the collection, so background code reaches it through
    /// DispatcherInvoke.
    /// </summary>
    public void ClearPreview()
    {
        _xpsDocumentSource?.Clear();
        Attachments.Clear();
        MessagePanelVisibility = Visibility.Collapsed;

        TotalPages = 0;
        CurrentPage = 1;
        DisplayType = PreviewDisplayType.None;
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    #endregion

    #region Private Methods

    /// <summary>
    /// Runs once; the finalizer path stops after setting _disposed. The managed path cancels any
    /// pending load, closes the XPS source, detaches handlers and disposes both browser controls
    /// and the web view. Any exception is logged as a warning instead of thrown.
    /// </summary>
    private void Dispose(bool disposing)
    {
        try
        {
            if (_disposed) return;
            _disposed = true;
            if (disposing == false) return;

            // Disposing the SerialDisposable disposes the current CancellationDisposable, which
            // cancels the running load's token.
            _loadPreviewSerialDisposable?.Dispose();

            _xpsDocumentSource?.Dispose();

            if (XpsViewer != null) 
                XpsViewer.Dispatcher.UnhandledException -= Dispatcher_UnhandledException;

            Attachments?.Clear();

            if (WebHeader != null)
            {
                WebHeader.Navigating -= WebHeader_Navigating;

                try
                {
                    // The control's keyboard input site is unregistered, and its non-public
                    // _sinkElement field, if the field exists, is set to null before the control
                    // is disposed.
                    var site = ((IKeyboardInputSink)WebHeader).KeyboardInputSite;
                    if (site != null)
                    {
                        site.Unregister();

                        var fi = site.GetType().GetField("_sinkElement", BindingFlags.Instance | BindingFlags.NonPublic);
                        if (fi != null)
                            fi.SetValue(site, null);
                    }
                }
                finally
                {
                    // Dispose runs even when the site cleanup throws.
                    WebHeader.Dispose();
                }
            }

            if (WebPreview != null)
            {
                WebPreview.LoadCompleted -= WebPreview_LoadCompleted;

                try
                {
                    var site = ((IKeyboardInputSink)WebPreview).KeyboardInputSite;
                    if (site != null)
                    {
                        site.Unregister();

                        var fi = site.GetType().GetField("_sinkElement", BindingFlags.Instance | BindingFlags.NonPublic);
                        if (fi != null)
                            fi.SetValue(site, null);
                    }
                }
                finally
                {
                    WebPreview.Dispose();
                }
            }

            WebViewControl?.Dispose();
            // Removes the command bindings added by the constructor, every data binding on the
            // panel and the local PadPagingControl value.
            CommandBindings.Clear();
            BindingOperations.ClearAllBindings(this);
            ClearValue(PadPagingControlProperty);
        }
        catch (Exception ex)
        {
            Trace.WriteWarning(string.Format("Dispose of preview panel control failed. {0}", ex));
        }
    }

    /// <summary>
    /// Calls Dispose(false), which only marks the panel disposed.
    /// </summary>
    ~PreviewPanel()
    {
        Dispose(false);
    }

    /// <summary>
    /// Refreshes the item behind a SlimListItem and records when it no longer exists. Only a
    /// SlimListItem not yet flagged and wrapping an SPFileItem is checked. After EnsureItemAsync, a
    /// missing item flags the wrapper and is passed to the local service's UpdateRecentFiles on a
    /// worker thread.
    /// </summary>
    private static async Task EnsureActualItemExistsAsync(FileListItem previewItem)
    {
        //If the item is a slim list item then ensure we have the item
        if (previewItem is not SlimListItem slimListItem)
        {
            return;
        }

        if (slimListItem.NoLongerExists)
        {
            return;
        }

        var actualItem = slimListItem.ActualItem;
        if (actualItem is not SPFileItem spFileItem)
        {
            //Nothing to do if the item cannot be cast to SPFileItem.
            return;
        }

        //Get the refreshed item.
        await spFileItem.EnsureItemAsync();

        //Return if the item is not flagged as Not Exists
        if (!spFileItem.NoLongerExists)
        {
            return;
        }

        //Decorate the SlimListItem with the NoLongerExists
        slimListItem.NoLongerExists = true;

        //If we have gotten to this point we have an item that we know no longer exists.
        await Task.Run(() =>
        {
            // The wrapper passed in, not the refreshed inner item, is the one sent in the update
            // list.
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                proxy.UpdateRecentFiles([previewItem]));
        });
    }

    /// <summary>
    /// Checks the text after the last dot, so "a.b.xlsx" is checked as "xlsx". A name without a dot
    /// is never treated as an Excel file.
    /// </summary>
    private static bool IsExcelFile(string fileName)
    {
        if (fileName.Contains(".") == false)
            return false;
        var ext = fileName.Split('.').Last();
        return FileUtils.IsExcelFileType(ext);
    }

    /// <summary>
    /// Asks the local service whether the file is too large to preview. The flag stays false if the
    /// callback does not set it.
    /// </summary>
    private static bool IsFileTooLargeForPreview(string sitePath, string folderName, string fileName)
    {
        var isFileTooLargeForPreview = false;

        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            isFileTooLargeForPreview = proxy.IsFileTooLargeForPreview(sitePath, folderName, fileName));

        if (isFileTooLargeForPreview)
            return true;

        return false;
    }

    /// <summary>
    /// Converts raw .msg or .eml bytes into MHT bytes that include a header block. A name ending in
    /// .msg, compared case-insensitively, uses the msg loader; any other name uses the eml loader.
    /// On failure the error is logged and an empty array is returned, and the loaded message is
    /// disposed in every case.
    /// </summary>
    private static byte[] GetPreviewHtmlWithHeaderBytes(byte[] b, string fileName)
    {
        MailMessage mailMessage = null;

        try
        {
            using var ms = new MemoryStream();
            ms.Write(b, 0, b.Length);
            ms.Position = 0;

            mailMessage = fileName.EndsWith(".msg", StringComparison.OrdinalIgnoreCase)
                ? MailMessage.Load(ms, new MsgLoadOptions())
                : MailMessage.Load(ms, new EmlLoadOptions());

            using var mdMs = new MemoryStream();
            // The offset is the local zone's UTC offset on the message's own date, so the header
            // is written with the offset that applied on that date, daylight saving included.
            mailMessage.TimeZoneOffset = TimeZone.CurrentTimeZone.GetUtcOffset(mailMessage.Date);
            var saveOptions = new MhtSaveOptions
                {MhtFormatOptions = MhtFormatOptions.WriteHeader};
            
            mailMessage.Save(mdMs, saveOptions);

            var bytes = new byte[mdMs.Length];
            mdMs.Position = 0;
            mdMs.Read(bytes, 0, (int) mdMs.Length);

            return bytes;
        }
        catch (Exception e)
        {
            Trace.WriteError(string.Format("Unable to generate lite preview for file {0} - {1}", fileName, e));
            return [];
        }
        finally
        {
            mailMessage?.Dispose();
        }
    }

    /// <summary>
    /// Converts a whole file into an XPS holding only currentPage, and reports in pages how many
    /// pages, sheets or slides the file has. The extension picks the converter: PDF first, then the
    /// Word, Excel and PowerPoint lists. Unsupported types and any failure return an empty array
    /// with pages set to 1, which callers take as no XPS.
    /// </summary>
    private static byte[] GetLitePreviewXpsPagedBytes(byte[] b, string fileName, int currentPage, out int pages)
    {
        try
        {
            // The input is copied into a stream positioned at 0 because the Aspose loaders read
            // from a stream.
            using var fileStream = new MemoryStream();
            fileStream.Write(b, 0, b.Length);
            fileStream.Position = 0;

            if (fileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase))
            {
                return GetLitePreviewXpsPagedBytes_ForPdf(fileStream, currentPage, out pages);
            }

            if (FileNameEndsWithWordCompatibleExtension(fileName))
            {
                return GetLitePreviewXpsPagedBytes_ForWord(fileStream, currentPage, out pages);
            }

            if (FileNameEndsWithExcelCompatibleExtension(fileName))
            {
                // The .csv flag is passed separately because the CSV file format is set on the
                // workbook after loading.
                return GetLitePreviewXpsPagedBytes_ForExcel(fileStream, fileName.EndsWith(".csv", StringComparison.OrdinalIgnoreCase),
                    currentPage, out pages);
            }

            if (FileNameEndsWithPowerPointCompatibleExtension(fileName))
            {
                return GetLitePreviewXpsPagedBytes_ForPowerPoint(fileStream, fileName, currentPage, out pages);
            }

            Trace.WriteWarning("Unable to generate lite preview for file " + fileName + ". Type not supported");
            pages = 1;
            return [];
        }
        catch (Exception e)
        {
            Trace.WriteError(string.Format("Unable to generate lite preview for file {0} - {1}", fileName, e));
            pages = 1;
            return [];
        }
    }


    /// <summary>
    /// Aspose.Pdf page collections start at 1, so currentPage is used as is. Page 3 copies
    /// pdfDoc.Pages[3] into a new one-page document, which is saved as XPS, while pages gets the
    /// full page count of the source.
    /// </summary>
    private static byte[] GetLitePreviewXpsPagedBytes_ForPdf(Stream fileStream, int currentPage, out int pages)
    {
        using var pdfDoc = new Aspose.Pdf.Document(fileStream);
        using var document = new Aspose.Pdf.Document();
        using var ms = new MemoryStream();

        document.Pages.Add(pdfDoc.Pages[currentPage]);
        pages = pdfDoc.Pages.Count;

        var options = new Aspose.Pdf.XpsSaveOptions();
        document.Save(ms, options);

        ms.Position = 0;
        return GetBytes(ms);
    }
    
    /// <summary>
    /// PageSet counts pages from zero, so page 3 becomes PageSet(2). Only that page goes into the
    /// XPS, while pages gets the whole document's PageCount.
    /// </summary>
    private static byte[] GetLitePreviewXpsPagedBytes_ForWord(Stream fileStream, int currentPage, out int pages)
    {
        var wordDoc = new Aspose.Words.Document(fileStream);

        pages = wordDoc.PageCount;

        using var ms = new MemoryStream();
        var options = new Aspose.Words.Saving.XpsSaveOptions {PageSet = new Aspose.Words.Saving.PageSet(currentPage - 1)};

        wordDoc.Save(ms, options);

        ms.Position = 0;
        return GetBytes(ms);
    }

    /// <summary>
    /// Each worksheet counts as a page, so pages is the sheet count. Page 2 copies Worksheets[1]
    /// into the first sheet of a new workbook at 100% zoom before saving it as XPS.
    /// </summary>
    private static byte[] GetLitePreviewXpsPagedBytes_ForExcel(Stream fileStream, bool isCsv, int currentPage,
        out int pages)
    {
        var workbook = new Aspose.Cells.Workbook(fileStream);

        if (isCsv) workbook.FileFormat = Aspose.Cells.FileFormatType.Csv;

        pages = workbook.Worksheets.Count;

        using var ms = new MemoryStream();

        var previewWorkbook = new Aspose.Cells.Workbook();
        previewWorkbook.Worksheets[0].Copy(workbook.Worksheets[currentPage - 1]);
        previewWorkbook.Worksheets[0].PageSetup.Zoom = 100;

        previewWorkbook.Save(ms, Aspose.Cells.SaveFormat.Xps);

        ms.Position = 0;
        return GetBytes(ms);
    }

    /// <summary>
    /// Each slide counts as a page. A clone of the chosen slide goes into a new presentation, and
    /// the slide that presentation starts with is then removed so the XPS holds just the clone.
    /// </summary>
    private static byte[] GetLitePreviewXpsPagedBytes_ForPowerPoint(Stream fileStream, string fileName,
        int currentPage, out int pages)
    {
        var document = new Aspose.Slides.Presentation(fileStream);

        pages = document.Slides.Count;

        using var ms = new MemoryStream();
        var presentation = new Aspose.Slides.Presentation();
        var currentSlide = document.Slides[currentPage - 1];

        // For names ending in "ppt" the clone is appended, so the starting slide stays at index 0
        // and index 0 is removed. Otherwise the clone is inserted at 0, which pushes the starting
        // slide to index 1. The Count check skips removal when only one slide exists.
        var index = 0;
        if (fileName.EndsWith("ppt", StringComparison.OrdinalIgnoreCase))
            presentation.Slides.AddClone(currentSlide);
        else
        {
            presentation.Slides.InsertClone(0, currentSlide);
            index = 1;
        }

        if (presentation.Slides.Count > 1)
            presentation.Slides.RemoveAt(index);

        presentation.Save(ms, Aspose.Slides.Export.SaveFormat.Xps);

        ms.Position = 0;
        return GetBytes(ms);
    }

    /// <summary>
    /// Renders the requested page as JPEG bytes instead of XPS, for callers whose XPS conversion
    /// gave nothing. The extension picks the renderer in the same order as
    /// GetLitePreviewXpsPagedBytes, and any other type is read as an image. Failures are logged and
    /// give an empty array, and the input stream is closed in every case.
    /// </summary>
    private static byte[] GetLitePreviewPagedBytes(byte[] b, string fileName, int currentPage)
    {
        var fileStream = new MemoryStream();

        try
        {
            fileStream.Write(b, 0, b.Length);
            fileStream.Position = 0;

            if (fileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase))
            {
                return GetLitePreviewPagedBytes_ForPdf(fileStream, currentPage);
            }

            if (FileNameEndsWithWordCompatibleExtension(fileName))
            {
                return GetLitePreviewPagedBytes_ForWord(fileStream, currentPage);
            }

            if (FileNameEndsWithExcelCompatibleExtension(fileName))
            {
                return GetLitePreviewPagedBytes_ForExcel(fileStream, fileName.EndsWith(".csv", StringComparison.OrdinalIgnoreCase),
                    currentPage);
            }

            if (FileNameEndsWithPowerPointCompatibleExtension(fileName))
            {
                return GetLitePreviewPagedBytes_ForPowerPoint(fileStream, fileName, currentPage);
            }

            return GetLitePreviewPagedBytes_ForOther(fileStream);
        }
        catch (Exception e)
        {
            Trace.WriteError(string.Format("Unable to generate lite preview for file {0} - {1}", fileName, e));
            return [];
        }
        finally
        {
            fileStream.Close();
            fileStream.Dispose();
        }
    }

    /// <summary>
    /// Renders one PDF page, numbered from 1, to JPEG at 300 DPI and quality 100. Unlike the Word
    /// and Excel renderers, it appends no page count.
    /// </summary>
    private static byte[] GetLitePreviewPagedBytes_ForPdf(Stream fileStream, int currentPage)
    {
        var fileDoc = new Aspose.Pdf.Document(fileStream);

        using var ms = new MemoryStream();
        var jpegDevice = new JpegDevice(new Resolution(300), 100);
        jpegDevice.Process(fileDoc.Pages[currentPage], ms);

        ms.Position = 0;
        return GetBytes(ms);
    }

    /// <summary>
    /// Draws one Word page onto a white 96 DPI bitmap at scale 1 and returns it as JPEG with one
    /// extra byte appended that holds the document's page count. For a 7-page document the result
    /// is the JPEG bytes followed by 7. The cast to byte keeps only the low 8 bits, so 260 pages
    /// would be stored as 4.
    /// </summary>
    private static byte[] GetLitePreviewPagedBytes_ForWord(Stream fileStream, int currentPage)
    {
        var wordDoc = new Aspose.Words.Document(fileStream);

        // GetPageInfo and RenderToScale take a zero-based index, so page 1 becomes index 0.
        var pageNumber = currentPage - 1;

        var pageInfo = wordDoc.GetPageInfo(pageNumber);

        var dpi = Convert.ToInt32(96);
        float scale = Convert.ToSingle(1);

        // The bitmap is sized from the page's pixel size at this scale and DPI, so it matches the
        // page exactly.
        var sizeInPixels = pageInfo.GetSizeInPixels(scale, dpi);

        Bitmap bitmap = null;
        try
        {
            bitmap = new Bitmap(sizeInPixels.Width, sizeInPixels.Height);

            using var ms = new MemoryStream();
            bitmap.SetResolution(dpi, dpi);
            using var g
                = Graphics.FromImage(bitmap);
            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
            // Clearing to white first gives the page an opaque background; a new Bitmap starts
            // transparent, and JPEG has no alpha channel.
            g.Clear(System.Drawing.Color.White);
            wordDoc.RenderToScale(pageNumber, g, 0, 0, scale);

            bitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg);
            ms.Position = 0;
            var bytes = GetBytes(ms);

            Array.Resize(ref bytes, bytes.Length + 1);
            bytes[bytes.Length - 1] = ((byte) wordDoc.PageCount);
            return bytes;
        }
        finally
        {
            bitmap?.Dispose();
        }
    }

    /// <summary>
    /// Renders one worksheet, with page n meaning Worksheets[n-1], as a single JPEG. Margins are
    /// set to zero and OnePagePerSheet puts the whole sheet on one image. The sheet count is
    /// appended as a last byte, as in the Word renderer.
    /// </summary>
    private static byte[] GetLitePreviewPagedBytes_ForExcel(Stream fileStream, bool isCsv, int currentPage)
    {
        var workbook = new Aspose.Cells.Workbook(fileStream);

        if (isCsv) workbook.FileFormat = Aspose.Cells.FileFormatType.Csv;

        using var ms = new MemoryStream();
        var workSheet = workbook.Worksheets[currentPage - 1];

        workSheet.PageSetup.LeftMargin = 0;
        workSheet.PageSetup.RightMargin = 0;
        workSheet.PageSetup.BottomMargin = 0;
        workSheet.PageSetup.TopMargin = 0;
        
        var iop = new Aspose.Cells.Rendering.ImageOrPrintOptions
        {
            ImageType = Aspose.Cells.Drawing.ImageType.Jpeg,
            OnePagePerSheet = true,
        };

        using (var resultImage = new Aspose.Cells.Rendering.SheetRender(workSheet, iop).ToImage(0))
        {
            resultImage.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg);
        }

        ms.Position = 0;
        var pages = workbook.Worksheets.Count;
        var bytes = GetBytes(ms);

        Array.Resize(ref bytes, bytes.Length + 1);
        bytes[bytes.Length - 1] = ((byte) pages);
        return bytes;
    }
    
    
    /// <summary>
    /// Renders one slide as JPEG: .pptx files at scale 1, other names at a fixed 800 by 600 size.
    /// Only names not ending in .pptx get the slide count appended as a last byte.
    /// </summary>
    private static byte[] GetLitePreviewPagedBytes_ForPowerPoint(Stream fileStream, string fileName, int currentPage)
    {
        var presentation = new Aspose.Slides.Presentation(fileStream);
        using var ms = new MemoryStream();
        currentPage = currentPage > presentation.Slides.Count || currentPage < 1 ? 0 : currentPage;
        var isLegacy = !fileName.EndsWith(".pptx", StringComparison.OrdinalIgnoreCase);

        var image = !isLegacy
            ? presentation.Slides[currentPage - 1].GetImage(1f, 1f)
            : presentation.Slides[currentPage - 1].GetImage(new System.Drawing.Size(800, 600));

        image.Save(ms, Aspose.Slides.ImageFormat.Jpeg);
        ms.Position = 0;
        var bytes = GetBytes(ms);

        if (isLegacy == false)
            return bytes;

        Array.Resize(ref bytes, bytes.Length + 1);
        bytes[bytes.Length - 1] = ((byte) presentation.Slides.Count);
        return bytes;
    }

    /// <summary>
    /// Reads any other file as an image and returns it as JPEG. Images wider than 800 pixels are
    /// scaled to 800 wide with the height kept in ratio, so a 1600 by 1200 image gives ratio 0.75
    /// and an 800 by 600 result. Narrower images are re-encoded at their own size.
    /// </summary>
    private static byte[] GetLitePreviewPagedBytes_ForOther(Stream fileStream)
    {
        var image = System.Drawing.Image.FromStream(fileStream);

        using (image)
        {
            using var ms = new MemoryStream();
            var imageRatio = (float) image.Height/image.Width;
            if (image.Width > 800)
            {
                using var bitmap = new Bitmap(800, (int) (800*imageRatio));
                using var g
                    = Graphics.FromImage(bitmap);
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                g.DrawImage(image, new Rectangle(0, 0, 800, (int) (800*imageRatio)),
                    new Rectangle(0, 0, image.Width, image.Height), GraphicsUnit.Pixel);

                bitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg);
            }
            else
                image.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg);

            ms.Position = 0;
            return GetBytes(ms);
        }
    }

    /// <summary>
    /// ToArray copies the whole stream regardless of Position; a failure gives an empty array
    /// rather than an exception.
    /// </summary>
    private static byte[] GetBytes(MemoryStream ms)
    {
        try
        {
            return ms.ToArray();
        }
        catch
        {
            return [];
        }
    }

    /// <summary>
    /// Extensions the Word converter handles, plain text and XML included; matching follows
    /// IsSupported.
    /// </summary>
    private static bool FileNameEndsWithWordCompatibleExtension(string fileName)
    {
        string[] supportedTypes =
        [
            "rtf", "txt", "xml",
            "doc", "docx", "dot", "dotx", "dotm",
            "config"
        ];

        return IsSupported(fileName, supportedTypes);
    }

    private static bool FileNameEndsWithExcelCompatibleExtension(string fileName)
    {
        string[] supportedTypes = ["csv", "xls", "xlsx", "xlt", "xlsm"];

        return IsSupported(fileName, supportedTypes);
    }

    private static bool FileNameEndsWithPowerPointCompatibleExtension(string fileName)
    {
        string[] supportedTypes = ["ppt", "pptx"];

        return IsSupported(fileName, supportedTypes);
    }

    private static bool IsEmailFile(string fileName)
    {
        string[] supportedTypes = ["eml", "msg"];

        return IsSupported(fileName, supportedTypes);
    }

    /// <summary>
    /// Checked before the general path in LoadPreviewTask, so rtf, txt and xml files take the PDF
    /// route even though the Word list also names them.
    /// </summary>
    private static bool IsPdfOrTextFile(string fileName)
    {
        string[] supportedTypes = ["pdf", "pdfx", "rtf", "txt", "xml"];
        return IsSupported(fileName, supportedTypes);
    }

    /// <summary>
    /// Matches when fileName ends with a dot plus any non-blank entry, ignoring case. "Report.PDF"
    /// matches "pdf", but "mypdf" does not because the dot is required. Blank names, a null list
    /// and blank entries never match. Full URLs work too, since only the end of the text is
    /// compared.
    /// </summary>
    private static bool IsSupported(string fileName, string[] supportedExtensions)
    {
        if (string.IsNullOrWhiteSpace(fileName) || supportedExtensions == null)
            return false;

        return supportedExtensions
            .Any(str => !string.IsNullOrWhiteSpace(str) && fileName.EndsWith("." + str, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>
    /// Reads recipients, sender, subject, date and the attachment list from .msg or .eml bytes,
    /// choosing the loader by a lower-case .msg check. On failure the error is logged and the
    /// object is returned with whatever fields were set before it. If loading itself failed, that
    /// means an empty Attachments list and null strings.
    /// </summary>
    private static EmailHeaderInfo GetEmailHeaderInfo(byte[] b, string sitePath, string fileName)
    {
        var headerInfo = new EmailHeaderInfo();

        using var fileStream = new MemoryStream();
        try
        {
            fileStream.Write(b, 0, b.Length);
            fileStream.Position = 0;

            using var mm = fileName.ToLowerInvariant().EndsWith(".msg")
                ? MailMessage.Load(fileStream, new MsgLoadOptions())
                : MailMessage.Load(fileStream, new EmlLoadOptions());

            headerInfo.To = mm.To == null ? string.Empty : GetRecipientNames(mm.To);
            headerInfo.CC = mm.CC == null ? string.Empty : GetRecipientNames(mm.CC);
            var attachments = GetAttachmentDetails(mm, sitePath);
            headerInfo.Attachments.AddRange(attachments);
            headerInfo.From = mm.From?.DisplayName ?? string.Empty;
            headerInfo.FromAddress = mm.From?.Address ?? string.Empty;
            headerInfo.Subject = mm.Subject ?? string.Empty;
            headerInfo.Date = mm.Date;
            return headerInfo;
        }
        catch (Exception ex)
        {
            Trace.WriteError(string.Format("Failed to render lite email header details - {0}", ex));
        }

        return headerInfo;
    }

    /// <summary>
    /// Lists every attachment of the message with its position as the index, which
    /// GetEmailAttachment later uses to fetch that attachment. An embedded message (media type
    /// message/rfc822) without an extension gets ".msg" added to its file name, while its display
    /// name is kept.
    /// </summary>
    private static IEnumerable<PreviewAttachmentDetails> GetAttachmentDetails(MailMessage mm,
        string sitePath)
    {
        var details = new List<PreviewAttachmentDetails>();

        if (mm?.Attachments == null)
            return details;

        var totalAttachments = mm.Attachments.Count;
        for (var ndx = 0; ndx < totalAttachments; ndx++)
        {
            var attachment = mm.Attachments[ndx];
            var displayName = attachment.Name;
            var fileName = displayName;
            if (IsEncapsulatedMessage(attachment) && !HasFileExtension(displayName))
                fileName += ".msg";

            var attachmentDetails = new PreviewAttachmentDetails(fileName, displayName, sitePath, ndx);
            details.Add(attachmentDetails);
        }

        return details;
    }

    private static bool IsEncapsulatedMessage(AttachmentBase attachment)
    {
        return attachment.ContentType.MediaType.Equals("message/rfc822", StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Names containing a character from Path.GetInvalidPathChars are not passed to
    /// Path.HasExtension. For them, true means the text from the last dot on is exactly ".msg",
    /// compared case-sensitively. All other names use Path.HasExtension.
    /// </summary>
    private static bool HasFileExtension(string fileName)
    {
        return fileName.IndexOfAny(Path.GetInvalidPathChars()) >= 0
            ? fileName.Contains(".") &&
              fileName.Substring(fileName.LastIndexOf(".", StringComparison.OrdinalIgnoreCase)).Equals(".msg")
            : Path.HasExtension(fileName);
    }

    /// <summary>
    /// Prefers each contact's display name, falls back to its address and skips contacts that have
    /// neither. One contact with a name and one with only an address give "name; address".
    /// </summary>
    private static string GetRecipientNames(MailAddressCollection contacts)
    {
        var names = new List<string>();
        foreach (var contact in contacts)
            if (contact != null)
            {
                if (!string.IsNullOrEmpty(contact.DisplayName))
                    names.Add(contact.DisplayName);
                else if (!string.IsNullOrEmpty(contact.Address)) 
                    names.Add(contact.Address);
            }

        return string.Join("; ", names);
    }

    /// <summary>
    /// A WOPI frame is offered only on lite servers whose server type title is not "Client Side
    /// Only", and only for docx, dotx, xlsx, pptx and pdf.
    /// </summary>
    private static bool SupportsWopiFrame(Server server, string fileNameOrUrl)
    {
        return (server.IsLiteServer && server.ServerType.Title != "Client Side Only") &&
               FileTypeSupportsWopiFrame(fileNameOrUrl);
    }

    /// <summary>
    /// An embedded frame needs a non-blank unique id, a web URL that ServerUtils.Is365 accepts, and
    /// an extension in the embedded list.
    /// </summary>
    private static bool SupportsEmbeddedFrame(string webUrl, string fileNameOrUrl, string fileUniqueId)
    {
        return !string.IsNullOrWhiteSpace(fileUniqueId) &&
               ServerUtils.Is365(webUrl) &&
               FileTypeSupportsEmbeddedFrame(fileNameOrUrl);
    }

    private static bool FileTypeSupportsWopiFrame(string fileNameOrUrl)
    {
        string[] supportedTypes = ["docx", "dotx", "xlsx", "pptx", "pdf"];
        return IsSupported(fileNameOrUrl, supportedTypes);
    }

    /// <summary>
    /// Extensions the embedded viewer is asked to show. Matching goes through IsSupported, so
    /// letter case and repeated entries make no difference.
    /// </summary>
    private static bool FileTypeSupportsEmbeddedFrame(string fileNameOrUrl)
    {
        string[] supportedTypes =
        [
            "MOVIE", "PAGES", "PICT",
            "SKETCH",
            "AI", "PDF", "PSB", "PSD",
            "3G2", "3GP", "3GPP", "ASF", "AVI", "M2TS", "M4A", "M4V", "MKV", "MOV", "MP3", "MP4", "MP4V", "MTS", "TS",
            "WAV", "WEBM", "WMA",
            "WMV",
            "DWG", "FBX",
            "ERF",
            "ZIP", "Z",
            "DCM", "DCM30", "DICM", "DICOM", "PLY",
            "HCP",
            "AI", "BMP", "EMF", "EPS", "GIF", "HEIC", "HEIF", "JPE", "JPEG", "JPG", // Image Files
            "MEF", "MRW", "NEF", "NRW", "ORF", "PANO", "PEF", "PNG", "PSD", "RW2", "SPM", // Image Files
            "SVG", "TIF", "TIFF", "WMF", "XBM", "XCF", "GIF", // Image Files
            "KEY",
            "LOG",
            "CSV", "DIC", "DOC", "DOCM", "DOCX", "DOTM", "DOTX", "POT", // Office Files
            "POTM", "POTX", "PPS", "PPSM", "PPSX", "PPT", "PPTM", "PPTX", "XD", "XLS", // Office Files
            "XLSB", "XLSX", "SLTX", "EML", "MSG",
            "VSD", "VSDX", // Visio Files
            "CUR", "ICO", "ICON",
            "EPUB",
            "ODP", "ODS",
            "ODT",
            "ARW", "CR2", "CRW", "DNG",
            "RTF",
            "ABAP",
            "ADA", "ADP",
            "AHK", "AS", "AS3",
            "ASC", "ASCX", "ASM", "ASP", "AWK",
            "BAS", "BASH", "BASH_LOGIN", "BASH_LOGOUT", "BASH_PROFILE", "BASHRC", "BAT", "BIB", "BSH", "BUILD",
            "BUILDER",
            "C", "C++", "CAPFILE",
            "CBK", "CC", "CFC", "CFM", "CFML", "CL", "CLJ", "CMAKE", "CMD", "COFFEE", "CPP", "CPT", "CPY", "CS",
            "CSHTML",
            "CSON", "CSPROJ", "CSS", "CTP", "CXX",
            "D", "DDL", "DI. DIF", "DIFF", "DISCO", "DML", "DTD", "DTML",
            "EL", "EMAKE", "ERB", "ERL",
            "F90", "F95", "FS", "FSI", "FSSCRIPT", "FSX",
            "GEMFILE", "GEMSPEC", "GITCONFIG", "GO", "GROOVY", "GVY",
            "H", "H++", "HAML", "HANDLEBARS", "HBS", "HRL", "HS", "HTC", "HTML", "HXX", "IDL", "IIM", "INC", "INF",
            "INI", "INL", "IPP", "IRBRC",
            "JADE", "JAV", "JAVA", "JS", "JSON", "JSP", "JSX",
            "L", "LESS", "LHS", "LISP", "LOG", "LST", "LTX", "LUA",
            "M", "MAKE", "MARKDN", "MARKDOWN", "MD", "MDOWN", "MKDN", "ML", "MLI", "MLL", "MLY", "MM", "MUD",
            "NFO",
            "OPML", "OSASCRIPT", "OUT",
            "P", "PAS", "PATCH", "PHP", "PHP2", "PHP3", "PHP4", "PHP5", "PL", "PLIST", "PM", "POD", "PP", "PROFILE",
            "PROPERTIES", "PS", "PS1", "PT", "PY", "PYW",
            "R", "RAKE", "RB", "RBX", "RC", "RE", "README", "REG", "REST", "RESW", "RESX", "RHTML", "RJS", "RPROFILE",
            "RPY", "RSS", "RST", "RXML",
            "S", "SASS", "SCALA", "SCM", "SCONSCRIPT", "SCONSTRUCT", "SCRIPT", "SCSS", "SGML", "SH", "SHTML", "SML",
            "SQL", "STY",
            "TCL", "TEX", "TEXT", "TEXTILE", "TLD", "TLI", "TMPL", "TPL", "TXT",
            "VB", "VI", "VIM",
            "WSDL",
            "XAML", "XHTML", "XOML", "XML", "XSD", "XSL", "XSLT",
            "YAML", "YAWS", "YML",
            "ZSH",

            "HTM", "HTML", "Markdown", "MD",

            "URL"
        ];

        return IsSupported(fileNameOrUrl, supportedTypes);
    }

    /// <summary>
    /// True only when a parent file list is found and reports FileDataIsBusy; without such a parent
    /// the panel is not treated as busy.
    /// </summary>
    private bool IsFileListBusy()
    {
        return TryGetFileList(out var fileList) && fileList.FileDataIsBusy;
    }

    /// <summary>
    /// Background body of LoadPreview. After taking the semaphore it refreshes the item and unwraps
    /// a SlimListItem. It rejects null items, items that are not SPFileItem and folders, swaps link
    /// items for their target URL, then passes the site URL, file URL and id to LoadPreviewTask.
    /// Cancellation is swallowed, other errors show the error pane, and the semaphore is released
    /// only if it was taken.
    /// </summary>
    private async Task LoadPreview(FileListItem previewItem, int page, CancellationToken cancelToken)
    {
        var acquired = false;
        try
        {
            await _semaphore.WaitAsync(cancelToken);
            acquired = true;
            
            await EnsureActualItemExistsAsync(previewItem);

            // The refresh may be slow, so a newer request may have cancelled this one in the
            // meantime.
            if (cancelToken.IsCancellationRequested)
            {
                return;
            }

            // Checked after EnsureItemAsync, which returns at once for null because null is not a
            // SlimListItem.
            if (previewItem == null)
            {
                Trace.WriteInformation("Preview Item is null. Cannot display preview.");
                ShowErrorPane();
                return;
            }

            var slimListItem = previewItem as SlimListItem;

            var workingItem = slimListItem != null
                ? slimListItem.ActualItem
                : previewItem;

            if (workingItem is not SPFileItem fileListItem)
                {
                    Trace.WriteInformation("Preview Item is not of type SPFileListItem. Cannot display preview.");
                    ShowErrorPane();
                    return;
                }


            string fileUrl = workingItem.FullFilePath;
            var siteUrl = workingItem.SitePath;
            var itemId = fileListItem.UniqueID;

            // Folders clear the panel and CurrentItem instead of showing the error pane.
            if (fileListItem.IsFolder)
            {
                // Can't do anything with folders
                CurrentItem = null;
                Trace.WriteInformation("Preview is not of type SPFileListItem. Cannot display preview.");
                DispatcherInvoke(ClearPreview, cancelToken);
                return;
            }

            // For links the shortcut target becomes the file URL. Targets that are blank or end in
            // .url or .aspx are rejected with only a log line, leaving the panel as it was.
            if (fileListItem.IsLink)
            {
                fileUrl = workingItem.GetLinkItemShortcutUrl();

                if (string.IsNullOrWhiteSpace(fileUrl) ||
                    fileUrl.EndsWith(".url", StringComparison.OrdinalIgnoreCase) ||
                    fileUrl.EndsWith(".aspx", StringComparison.OrdinalIgnoreCase))
                {
                    Trace.WriteInformation(
                        $"Preview Item is a Link. The linked document path of \"{fileUrl}\" is not supported for Previews. Cannot display preview.");
                    return;
                }

                // For a target outside the current site, the local service resolves the web URL,
                // so later steps that cut the site prefix off the file URL use that site.
                if (!fileUrl.StartsWith(siteUrl, StringComparison.OrdinalIgnoreCase))
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                        siteUrl = proxy.GetWebUrlFromUrl(fileUrl));

                // With no id, SupportsEmbeddedFrame is false, so the embedded frame is never tried
                // for links.
                itemId = string.Empty;
            }
            
            CurrentItem = fileListItem;

            if (cancelToken.IsCancellationRequested)
            {
                return;
            }

            LoadPreviewTask(siteUrl, fileUrl, itemId, page, cancelToken);
        }
        catch (OperationCanceledException)
        {
            //ignore
        }
        catch (Exception ex)
        {
            LoadPreviewTaskError($"Error starting preview retrieval. {ex}");
        }
        finally
        {
            if (acquired)
                _semaphore.Release();
        }
    }

    /// <summary>
    /// Chooses how to show the file and runs it on the calling background thread. Email files are
    /// handled first, then an embedded frame, then a WOPI frame; each frame falls through when it
    /// returns false. After that, files without an extension show nothing, PDF and text files take
    /// the XPS route with its fallbacks, too-large Excel files stop, and everything else goes to
    /// LoadOtherPreview.
    /// </summary>
    private void LoadPreviewTask(string siteUrl, string fileUrl, string fileUniqueId, int page,
        CancellationToken cancelToken)
    {
        // Set before anything else, so the loading state shows while the services are called.
        DisplayType = PreviewDisplayType.Loading;

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        CurrentPage = page;

        // The server is looked up by the server part of the site URL; the file name is the text
        // after the last slash.
        var serverUrl = UrlUtility.GetServerUrlFromUrl(siteUrl);
        var server = ServerCollection.Current[serverUrl];
        var fileName = fileUrl.Substring(fileUrl.LastIndexOf('/') + 1);

        if (IsEmailFile(fileName))
        {
            LoadEmailPreview(server, siteUrl, fileUrl, fileUniqueId, cancelToken);
            return;
        }

        // Use the option of an embedded frame (if supported)
        if (SupportsEmbeddedFrame(siteUrl, fileUrl, fileUniqueId))
        {
            if (LoadEmbeddedFramePreview(siteUrl, fileUrl, fileUniqueId, cancelToken))
            {
                return;
            }
        }
        
        if (cancelToken.IsCancellationRequested)
            return;
        
        // Use the option of a wopi frame (if supported)
        if (SupportsWopiFrame(server, fileUrl))
        {
            if (LoadWopiFramePreview(siteUrl, fileUrl, cancelToken))
            {
                return;
            }
        }
        
        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        // With siteUrl ending in "/sites/a" and fileUrl equal to siteUrl plus "/Docs/sub/f.docx",
        // cutting off the first siteUrl.Length characters leaves "/Docs/sub", and trimming gives
        // "Docs/sub". This relies on fileUrl starting with siteUrl.
        var folderWebRelativeUrl = fileUrl.Substring(0, fileUrl.LastIndexOf('/'));
        folderWebRelativeUrl = folderWebRelativeUrl.Substring(siteUrl.Length).TrimStart('/');

        // A file without an extension ends with DisplayType None, an empty panel rather than the
        // error pane.
        if (string.IsNullOrWhiteSpace(Path.GetExtension(fileName)))
        {
            DisplayType = PreviewDisplayType.None;
            return;
        }

        if (IsPdfOrTextFile(fileName))
        {
            LoadPdfPreview(server, siteUrl, folderWebRelativeUrl, fileName, page, cancelToken);
            return;
        }
        
        // A too-large Excel file ends the load here, without changing DisplayType from Loading.
        if (IsExcelFile(fileName) && IsFileTooLargeForPreview(siteUrl, folderWebRelativeUrl, fileName))
        {
            return;
        }

        LoadOtherPreview(server, siteUrl, folderWebRelativeUrl, fileName, page, cancelToken);
    }

    /// <summary>
    /// Builds a WOPI frame URL for the file and navigates the web view to it, returning true once
    /// navigation has been started. The local service is asked for the URL first; if it gives none,
    /// the URL is built from the site URL and the server's major version. Returns false when
    /// cancelled or when the file URL has no server-relative path.
    /// </summary>
    private bool LoadWopiFramePreview(string siteUrl, string fileUrl,
        CancellationToken cancelToken)
    {
        // Old web content and attachments are cleared first, so nothing from the previous file
        // stays visible.
        WebViewControl.Clear();
        ClearAttachmentPreview(cancelToken);

        if (cancelToken.IsCancellationRequested)
        {
            return false;
        }

        var serverRelativePath = UrlUtility.GetServerRelativeUrlFromUrl(fileUrl);

        if (string.IsNullOrWhiteSpace(serverRelativePath))
        {
            return false;
        }
        
        // The path is sent as sourcedoc and must start with a slash.
        if (!serverRelativePath.StartsWith("/"))
        {
            serverRelativePath = "/" + serverRelativePath;
        }
        
        var wopiFrameUrl = string.Empty;
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            wopiFrameUrl = proxy.GetWopiFrameUrl(siteUrl, serverRelativePath));

        if (cancelToken.IsCancellationRequested)
        {
            return false;
        }

        if (string.IsNullOrWhiteSpace(wopiFrameUrl))
        {
            var majorVersion = 0;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                majorVersion = proxy.GetServerMajorVersion(siteUrl));

            // Major version 16 and path "/sites/a/f.docx" give the site URL followed by
            // /_layouts/16/WopiFrame.aspx?sourcedoc=%2Fsites%2Fa%2Ff.docx&action=Interactivepreview,
            // with the path escaped by Uri.EscapeDataString.
            wopiFrameUrl = $"{siteUrl.TrimEnd('/')}/_layouts/{majorVersion}/WopiFrame.aspx?sourcedoc={Uri.EscapeDataString(serverRelativePath)}&action=Interactivepreview";
        }

        if (cancelToken.IsCancellationRequested)
        {
            return false;
        }

        // DisplayType is switched on the UI thread before navigation starts.
        DispatcherInvoke(() =>
        {
            DisplayType = PreviewDisplayType.Web;
        }, cancelToken);

        WebViewControl.Navigate(wopiFrameUrl);
        return true;
    }

    /// <summary>
    /// Builds an embedded viewer URL under the site's _layouts/15 folder and navigates to it. Word,
    /// Excel and PowerPoint types use Doc.aspx with the id upper-cased in braces, plus options for
    /// each type. Other types use embed.aspx with the id lower-cased, plus extra options for PDF.
    /// Returns false when cancelled or when the type is not in the embedded list.
    /// </summary>
    private bool LoadEmbeddedFramePreview(string siteUrl, string fileUrl, string fileUniqueId,
        CancellationToken cancelToken)
    {
        WebViewControl.Clear();
        ClearAttachmentPreview(cancelToken);

        if (cancelToken.IsCancellationRequested)
        {
            return false;
        }

        var embeddedFrameUrl = siteUrl;
        
        // Braces are stripped so each branch can add its own form: "{ab12}" becomes "ab12", then
        // "{AB12}" for Doc.aspx or "ab12" for embed.aspx.
        fileUniqueId = fileUniqueId.TrimStart('{').TrimEnd('}');

        var supportsEmbeddedFrame = FileTypeSupportsEmbeddedFrame(fileUrl); 
        if (!supportsEmbeddedFrame)
        {
            return false;
        }
        
        if (FileHelper.IsSupportedWordType(fileUrl))
        {
            embeddedFrameUrl = $"{embeddedFrameUrl}/_layouts/15/Doc.aspx?sourcedoc={{{fileUniqueId.ToUpperInvariant()}}}";
            embeddedFrameUrl += "&action=interactivepreview&defaultitemopen=1&wdembedcode=1&wdprint=1&wdstarton=1";
        }
        else if (FileHelper.IsSupportedExcelType(fileUrl))
        {
            embeddedFrameUrl = $"{embeddedFrameUrl}/_layouts/15/Doc.aspx?sourcedoc={{{fileUniqueId.ToUpperInvariant()}}}";
            embeddedFrameUrl += "&action=embedview&defaultitemopen=1&allowtyping=false&wddownloadbutton=true&wdhidegridlines=false&wdhideheaders=false&wdallowinteractivity=true&item=&isSPOFile=1";
        }
        else if (FileHelper.IsSupportedPowerPointType(fileUrl))
        {
            embeddedFrameUrl = $"{embeddedFrameUrl}/_layouts/15/Doc.aspx?sourcedoc={{{fileUniqueId.ToUpperInvariant()}}}";
            embeddedFrameUrl += "&action=interactivepreview&defaultitemopen=1&wdeaa=0&wdslideindex=1";
        }
        else
        {
            embeddedFrameUrl = $"{embeddedFrameUrl}/_layouts/15/embed.aspx?&UniqueId={fileUniqueId.ToLowerInvariant()}";
            embeddedFrameUrl += DMFUtilities.FileHelper.IsSupportedPdfType(fileUrl) ? "&showNewWindow=true&embed={\"af\":false,\"p\":1,\"z\":\"width\"}" : string.Empty;
        }

        if (cancelToken.IsCancellationRequested)
        {
            return false;
        }
                
        DispatcherInvoke(() =>
        {
            DisplayType = PreviewDisplayType.Web;
        }, cancelToken);

        WebViewControl.Navigate(embeddedFrameUrl);
        return true;
    }

    /// <summary>
    /// Takes the XPS route when the UseXPSForEmailPreview setting is on or the site fails
    /// ServerUtils.Is365. Otherwise it shows the message in an embedded frame and lists its
    /// attachments separately. Cancellation always propagates; other errors propagate when the
    /// setting is off, and when it is on the XPS route is run once more.
    /// </summary>
    private void LoadEmailPreview(Server server, string webUrl, string fileUrl, string fileUniqueId, 
        CancellationToken cancelToken)
    {
        var useXps = DMFUtilities.DMFSettings.Current.UseXPSForEmailPreview.Value;

        try
        {
            if (useXps || !ServerUtils.Is365(webUrl))
            {
                LoadEmailPreviewXps(server, webUrl, fileUrl, cancelToken);
            }
            else
            {
                // The frame's return value is not checked, so attachments are loaded whether or
                // not the frame was shown.
                LoadEmbeddedFramePreview(webUrl, fileUrl, fileUniqueId, cancelToken);
                LoadAttachmentPreview(server, webUrl, fileUrl, cancelToken);
            }
        }
        catch (OperationCanceledException)
        {
            throw;
        }
        catch
        {
            if (!useXps)
            {
                throw;
            }

            LoadEmailPreviewXps(server, webUrl, fileUrl, cancelToken);
        }
    }

    /// <summary>
    /// Fetches the email bytes only to read the attachment list, then fills Attachments on the UI
    /// thread; the message body is shown by the embedded frame.
    /// </summary>
    private void LoadAttachmentPreview(Server server, string webUrl, string fileUrl, CancellationToken cancelToken)
    {
        if (cancelToken.IsCancellationRequested)
        {
            return;
        }
        
        var emailBytes
            = new DMFServiceClient(webUrl, server).
                GetEmailPreviewBytes(webUrl, fileUrl);

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        var fileName = UrlUtility.GetLeafName(fileUrl);

        var headerInfo = GetEmailHeaderInfo(emailBytes, webUrl, fileName);

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }
        
        LoadAttachmentPreviewFinalize(cancelToken, headerInfo);
    }

    private void ClearAttachmentPreview(CancellationToken cancelToken)
    {
        DispatcherInvoke(() => { Attachments.Clear(); }, cancelToken);
    }

    /// <summary>
    /// headerInfo may be null; AddAttachmentDetails then just empties the list.
    /// </summary>
    private void LoadAttachmentPreviewFinalize(CancellationToken cancelToken,
        EmailHeaderInfo headerInfo)
    {
        DispatcherInvoke(() =>
        {
            AddAttachmentDetails(headerInfo?.Attachments);
        }, cancelToken);
    }

    /// <summary>
    /// Shows an email as a one-page XPS. The bytes are fetched, turned into MHT with a header by
    /// GetPreviewHtmlWithHeaderBytes, loaded by Aspose.Words as MHTML and saved as XPS. The header
    /// info is read from the original bytes so the attachment list can be shown with the document,
    /// and both page and total are 1.
    /// </summary>
    private void LoadEmailPreviewXps(Server server, string webUrl, string fileUrl,
        CancellationToken cancelToken)
    {
        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        var emailBytes
            = new DMFServiceClient(webUrl, server).
                GetEmailPreviewBytes(webUrl, fileUrl);

        var fileName = UrlUtility.GetLeafName(fileUrl);

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        var htmlWithHeaderBytes = GetPreviewHtmlWithHeaderBytes(emailBytes, fileName);

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        byte[] outputBytes;
        EmailHeaderInfo headerInfo;

        using (var ms = new MemoryStream())
        {
            ms.Write(htmlWithHeaderBytes, 0, htmlWithHeaderBytes.Length);
            ms.Position = 0;

            var loadOptions = new Aspose.Words.Loading.HtmlLoadOptions {LoadFormat = Aspose.Words.LoadFormat.Mhtml};
            var doc = new Aspose.Words.Document(ms, loadOptions);

            using (var outputStream = new MemoryStream())
            {
                doc.Save(outputStream, SaveFormat.Xps);

                outputStream.Position = 0;
                outputBytes = new byte[outputStream.Length];
                outputStream.Read(outputBytes, 0, outputBytes.Length);
            }
            
            headerInfo = GetEmailHeaderInfo(emailBytes, webUrl, fileName);
        }

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        LoadPreviewTaskFinalize(headerInfo, outputBytes, 1, 1, cancelToken);
    }

    /// <summary>
    /// Tries the paged XPS route first; any error other than cancellation falls back to
    /// LoadPdfPreviewNoXps.
    /// </summary>
    private void LoadPdfPreview(Server server, string siteUrl, string folderWebRelativeUrl, string fileName, int page,
        CancellationToken cancelToken)
    {
        try
        {
            LoadPdfPreviewXps(server, siteUrl, folderWebRelativeUrl, fileName, page, cancelToken);
        }
        catch (OperationCanceledException)
        {
            throw;
        }
        catch
        {
            LoadPdfPreviewNoXps(server, siteUrl, folderWebRelativeUrl, fileName, page, cancelToken);
        }
    }

    /// <summary>
    /// Lite servers go straight to the lite route. Other servers return a compressed preview image,
    /// which is decompressed and shown as a single-page image; a null result falls back to the lite
    /// route.
    /// </summary>
    private void LoadPdfPreviewNoXps(Server server, string siteUrl, string folderWebRelativeUrl, string fileName,
        int page, CancellationToken cancelToken)
    {
        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        if (server.IsLiteServer)
        {
            LoadOtherPreviewForLiteServers(server, siteUrl, folderWebRelativeUrl, fileName, page, cancelToken);
            return;
        }

        var pdfPreview
            = new DMFServiceClient(CurrentItem.SitePath, server).GetPDFPreview(siteUrl, folderWebRelativeUrl, fileName);

        var decompressedPreview = CompressionUtils.Decompress(pdfPreview);

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        if (decompressedPreview == null)
        {
            LoadOtherPreviewForLiteServers(server, siteUrl, folderWebRelativeUrl, fileName, page, cancelToken);
        }
        else
        {
            LoadPreviewTaskFinalize(decompressedPreview, cancelToken);
        }
    }

    /// <summary>
    /// Asks the server for a paged XPS. On lite servers the returned bytes are converted locally as
    /// a source file, and totalPages comes from that conversion; on other servers the bytes are
    /// used as they are. An empty result falls back to LoadPdfPreviewNoXps.
    /// </summary>
    private void LoadPdfPreviewXps(Server server, string siteUrl, string folderWebRelativeUrl, string fileName,
        int page, CancellationToken cancelToken)
    {
        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        var serverXpsBytes
            = new DMFServiceClient(siteUrl, server)
                .GetDocumentPreviewXPSPaged(siteUrl, folderWebRelativeUrl, fileName, page, out var totalPages);

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        var xpsBytes = server.IsLiteServer
            ? GetLitePreviewXpsPagedBytes(serverXpsBytes, fileName, page, out totalPages)
            : serverXpsBytes;

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        if (xpsBytes == null || xpsBytes.Length == 0)
            LoadPdfPreviewNoXps(server, siteUrl, folderWebRelativeUrl, fileName, page, cancelToken);
        else
            LoadPreviewTaskFinalize(xpsBytes, page, totalPages, cancelToken);
    }

    /// <summary>
    /// Routes by server kind; unless cancelled, both routes end in a finalize call or the error
    /// pane.
    /// </summary>
    private void LoadOtherPreview(Server server, string siteUrl, string folderWebRelativeUrl, string fileName,
        int page, CancellationToken cancelToken)
    {
        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        if (server.IsLiteServer)
        {
            LoadOtherPreviewForLiteServers(server, siteUrl, folderWebRelativeUrl, fileName, page, cancelToken);
            return;
        }

        LoadOtherPreviewForNonLiteServers(server, siteUrl, folderWebRelativeUrl, fileName, page, cancelToken);
    }

    /// <summary>
    /// Fetches the file's bytes from the service and converts them locally. It first tries a
    /// one-page XPS with the real page count, then, if that yields nothing, a single JPEG image.
    /// The page count returned by the service call is not used. Empty service bytes or a failed
    /// image render show the error pane.
    /// </summary>
    private void LoadOtherPreviewForLiteServers(Server server, string siteUrl, string folderWebRelativeUrl,
        string fileName, int page, CancellationToken cancelToken)
    {
        var serverBytes
            = new DMFServiceClient(siteUrl, server)
                .GetLiteDocumentPreviewXpsPaged(siteUrl, folderWebRelativeUrl, fileName, out var totalPages);

        if (serverBytes == null || serverBytes.Length == 0)
        {
            LoadPreviewTaskError("Could not show preview for file " + fileName);
            return;
        }

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        var xpsBytes = GetLitePreviewXpsPagedBytes(serverBytes, fileName, page, out var totalFilePages);

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        if (xpsBytes != null && xpsBytes.Length > 0)
        {
            LoadPreviewTaskFinalize(xpsBytes, page, totalFilePages, cancelToken);
            return;
        }

        xpsBytes = GetLitePreviewPagedBytes(serverBytes, fileName, page);

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        if (xpsBytes != null && xpsBytes.Length > 0)
            LoadPreviewTaskFinalize(xpsBytes, cancelToken);
        else
            LoadPreviewTaskError("Could not show preview for file " + fileName);
    }

    /// <summary>
    /// Tries three sources in order: the server's paged XPS, then the server's compressed page-1
    /// preview shown as an image, then the lite route with local conversion. A null result at each
    /// step moves to the next one.
    /// </summary>
    private void LoadOtherPreviewForNonLiteServers(Server server, string siteUrl, string folderWebRelativeUrl,
        string fileName, int page, CancellationToken cancelToken)
    {
        var proxy = new DMFServiceClient(siteUrl, server);

        var serverBytes
            = proxy.GetNonLiteDocumentPreviewXpsPaged(siteUrl, folderWebRelativeUrl, fileName, page, out var totalPages);

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        if (serverBytes != null)
        {
            LoadPreviewTaskFinalize(serverBytes, page, totalPages, cancelToken);
            return;
        }

        serverBytes = proxy.GetDocumentPreviewPaged(siteUrl, folderWebRelativeUrl, fileName, 1);

        var messageBytes = CompressionUtils.Decompress(serverBytes);

        if (cancelToken.IsCancellationRequested)
        {
            return;
        }

        if (messageBytes != null)
        {
            LoadPreviewTaskFinalize(messageBytes, cancelToken);
            return;
        }

        LoadOtherPreviewForLiteServers(server, siteUrl, folderWebRelativeUrl, fileName, page, cancelToken);
    }

    /// <summary>
    /// Shows a single image as a one-page fixed document on the UI thread. ClearPreview runs first,
    /// so TotalPages is 0 and the page commands stay disabled.
    /// </summary>
    private void LoadPreviewTaskFinalize(byte[] imageBytes, CancellationToken cancelToken)
    {
        DispatcherInvoke(() =>
        {
            ClearPreview();
            var fixedPage = new FixedPage();
            using (var ms = new MemoryStream())
            {
                ms.Write(imageBytes, 0, imageBytes.Length);
                ms.Position = 0;

                var bitmap = new BitmapImage();
                bitmap.BeginInit();
                // OnLoad decodes the whole image during EndInit, so the stream can be disposed
                // when the using block ends.
                bitmap.CacheOption = BitmapCacheOption.OnLoad;
                bitmap.StreamSource = ms;
                bitmap.EndInit();

                // A frozen bitmap is read-only and can be used from any thread.
                if (bitmap.CanFreeze)
                    bitmap.Freeze();

                var img = new Image {Source = bitmap};
                // The page takes the bitmap's size in device-independent units, so the image fills
                // it exactly.
                fixedPage.Width = bitmap.Width;
                fixedPage.Height = bitmap.Height;
                fixedPage.Children.Add(img);
            }

            var pageContent = new PageContent {Child = fixedPage};
            var fixedDocument = new FixedDocument();
            fixedDocument.Pages.Add(pageContent);

            DocumentSource = fixedDocument;
            DisplayType = PreviewDisplayType.Xps;
        }, cancelToken);
    }

    /// <summary>
    /// Shows XPS bytes with no email header; the empty EmailHeaderInfo leaves the attachment list
    /// empty.
    /// </summary>
    private void LoadPreviewTaskFinalize(byte[] documentBytes, int currentPage, int totalPages,
        CancellationToken cancelToken)
    {
        LoadPreviewTaskFinalize(new EmailHeaderInfo(), documentBytes, currentPage, totalPages, cancelToken);
    }

    /// <summary>
    /// Replaces the shown document on the UI thread. ClearPreview must come first: it resets
    /// TotalPages and CurrentPage and closes the previous XPS file, and the new values and new
    /// source then overwrite them.
    /// </summary>
    private void LoadPreviewTaskFinalize(EmailHeaderInfo headerInfo, byte[] documentBytes, int currentPage,
        int totalPages, CancellationToken cancelToken)
    {
        DispatcherInvoke(() =>
        {
            ClearPreview();

            TotalPages = totalPages;
            CurrentPage = currentPage;
            AddAttachmentDetails(headerInfo?.Attachments);

            DocumentSource = _xpsDocumentSource.GetDocumentSource(documentBytes);
            DisplayType = PreviewDisplayType.Xps;
        }, cancelToken);
    }

    /// <summary>
    /// Logs the text as an error and shows the error pane.
    /// </summary>
    private void LoadPreviewTaskError(string error)
    {
        Trace.WriteError(error);
        ShowErrorPane();
    }

    /// <summary>
    /// Invoked through DispatcherUtility without a cancellation token, so the error pane appears
    /// even when the load was cancelled in the meantime.
    /// </summary>
    private void ShowErrorPane()
    {
        DispatcherUtility.Invoke(() =>
        {
            ClearPreview();
            DisplayType = PreviewDisplayType.Error;
        });
    }

    /// <summary>
    /// Refills Attachments with copies made by the PreviewAttachmentDetails copy constructor; a
    /// null or empty list leaves it empty. Each Clear and Add raises HasAttachments through the
    /// collection handler.
    /// </summary>
    private void AddAttachmentDetails(IList<PreviewAttachmentDetails> attachments)
    {
        Attachments.Clear();
        if (attachments == null || !attachments.Any())
        {
            return;
        }

        foreach (var attachment in attachments)
        {
            var copy = new PreviewAttachmentDetails(attachment);
            Attachments.Add(copy);
        }
    }

    /// <summary>
    /// Turns the print command into a PrintPreviewItem routed event and marks the command handled.
    /// </summary>
    private void PrintCommandBinding_Executed(object sender, ExecutedRoutedEventArgs e)
    {
        RaiseEvent(new RoutedEventArgs(PrintPreviewItem, this));
        e.Handled = true;
    }

    /// <summary>
    /// Disables the command only when its parameter reads "2"; for any other parameter CanExecute
    /// is left untouched.
    /// </summary>
    private void fitToMaxPagesAcrossCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
        if (e == null || e.Parameter.ToString() != "2")
            return;

        e.CanExecute = false;
        e.Handled = true;
    }

    /// <summary>
    /// The handler is attached to the viewer's Dispatcher, which belongs to the thread that created
    /// the viewer, so it receives every unhandled exception on that dispatcher. It shows the
    /// message panel, turns the file list's expanders back on, and always marks the exception
    /// handled so the dispatcher keeps running.
    /// </summary>
    private void Dispatcher_UnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
    {
        try
        {
            MessagePanelVisibility = Visibility.Visible;

            if (TryGetFileList(out var fileList))
            {
                fileList.EnableExpanders = true;
            }
        }
        catch (Exception ex)
        {
            Trace.WriteError(string.Format("Error in Dispatcher_UnhandledException {0}", ex));
        }

        e.Handled = true;
    }

    /// <summary>
    /// Finds the file list through the visual tree. When AppContextHelper.IsOutlook is true it
    /// looks for a FileListWithPreview parent, otherwise for a TreeAndFiles parent. Returns false
    /// when no parent is found or the parent has no list.
    /// </summary>
    private bool TryGetFileList(out FileList fileList)
    {
        fileList = null;

        if (AppContextHelper.IsOutlook)
        {
            if (!VisualHelper.TryGetParent<FileListWithPreview>(this, out var explorerControl))
            {
                return false;
            }

            fileList = explorerControl.FileList;
            
            return fileList != null;
        }

        if (!VisualHelper.TryGetParent<TreeAndFiles>(this, out var explorerPanel))
        {
            return false;
        }

        fileList = explorerPanel.DMFFileList;
        
        return fileList != null;
    }
    
    private void XpsAttachmentsOnCollectionChanged(object sender,
        NotifyCollectionChangedEventArgs e)
    {
        OnPropertyChanged(nameof(HasAttachments));
    }

    /// <summary>
    /// Enabled while a later page exists. With TotalPages 0, as after ClearPreview or an image
    /// preview, it is disabled.
    /// </summary>
    private void MoveNextBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
        e.CanExecute = _currentPage < TotalPages;
    }

    /// <summary>
    /// Advances the page number first, then loads that page of CurrentItem through the public
    /// LoadPreview, which cancels any load still running.
    /// </summary>
    private void MoveNextBinding_Executed(object sender, ExecutedRoutedEventArgs e)
    {
        CurrentPage++;
        LoadPreview(CurrentItem, CurrentPage);
    }

    /// <summary>
    /// Enabled from page 2 on.
    /// </summary>
    private void MovePrevious_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
        e.CanExecute = _currentPage > 1;
    }

    private void MovePrevious_Executed(object sender, ExecutedRoutedEventArgs e)
    {
        CurrentPage--;
        LoadPreview(CurrentItem, CurrentPage);
    }

    /// <summary>
    /// Forces UTF-8 on the first document the preview browser loads, then refreshes so the page is
    /// read again with that charset. The lock and _defaultCharSetSet limit this to one successful
    /// run. A failure is logged and the flag stays unset, so the next load tries again.
    /// </summary>
    private void WebPreview_LoadCompleted(object sender, NavigationEventArgs e)
    {
        lock (_refreshLock)
        {
            try
            {
                if (_defaultCharSetSet)
                    return;

                dynamic dynamicDoc = WebPreview.Document;
                dynamicDoc.defaultCharset = "utf-8";
                dynamicDoc.charset = "utf-8";

                WebPreview.Refresh();

                _defaultCharSetSet = true;
            }
            catch (Exception ex)
            {
                Trace.WriteError(string.Format("Failed to reset encoding for Email preview. {0}", ex));
            }
        }
    }

    /// <summary>
    /// Every navigation in the header browser is treated as an attachment link. The index is read
    /// from the query and fragment and that attachment is opened, and the navigation itself is
    /// always cancelled in finally.
    /// </summary>
    private void WebHeader_Navigating(object sender, NavigatingCancelEventArgs e)
    {
        try
        {
            if (e.Uri == null)
                return;

            var attachmentIndex = GetAttachmentIndexFromQuery(e.Uri.Query + e.Uri.Fragment);
            DownloadAndOpenAttachment(attachmentIndex);
        }
        catch (Exception ex)
        {
            Trace.WriteWarning(string.Format("Exception occurred in PreviewPanel: webHeader_Navigating: {0}", ex));
        }
        finally
        {
            // Need to set this to false to prevent the navigation from actually occurring
            e.Cancel = true;
        }
    }

    /// <summary>
    /// Starts a drag of the clicked attachment, using the index from its Link; an unknown index
    /// does nothing. A .msg name is offered as .eml in the drag data.
    /// </summary>
    private void Image_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
    {
        var control = (Image) sender;
        var attachment = control.DataContext as PreviewAttachmentDetails;
        if (attachment?.Link == null) return;

        var attachmentIndex = GetAttachmentIndexFromQuery(attachment.Link.Query + attachment.Link.Fragment);

        try
        {
            if (TryGetAttachmentFromIndex(attachmentIndex, out var previewAttachmentDetails) == false)
                return;

            var fileName = GetAttachmentFileName(previewAttachmentDetails);

            // Open in eml instead so it doesn't need Outlook open to view
            if (fileName.EndsWith(".msg", StringComparison.OrdinalIgnoreCase))
                fileName = Path.ChangeExtension(fileName, "eml");

            var dataObject = DragDropUtilities.CreateDragDropDataForAttachment(fileName, attachmentIndex, CurrentItem);

            DragDrop.DoDragDrop((DependencyObject) e.Source, dataObject, DragDropEffects.All);
        }
        catch (Exception exception)
        {
            Trace.WriteWarning(string.Format("Exception occurred in Image_MouseLeftButtonDown: {0}", exception));
        }
    }

    /// <summary>
    /// Opens the attachment named in a hyperlink's query, as WebHeader_Navigating does, but without
    /// cancelling the navigation.
    /// </summary>
    private void AttachLink_RequestNavigate(object sender, RequestNavigateEventArgs e)
    {
        try
        {
            if (e.Uri == null)
                return;

            var attachmentIndex = GetAttachmentIndexFromQuery(e.Uri.Query + e.Uri.Fragment);
            DownloadAndOpenAttachment(attachmentIndex);
        }
        catch (Exception ex)
        {
            Trace.WriteWarning(string.Format("Exception occurred in attachLink_RequestNavigate: {0}", ex));
        }
    }

    /// <summary>
    /// Reads the index value from a query string containing at least one '&amp;'. The text from the
    /// second character up to the last '&amp;', and the text after it, are each split at '=', and
    /// only the first key of each is checked. "?name=a.pdf&amp;index=3" gives "name=a.pdf" and
    /// "index=3", so the result is 3. A missing or non-numeric index gives -1. A query without
    /// '&amp;', or a part without '=', throws.
    /// </summary>
    private static int GetAttachmentIndexFromQuery(string fullQuery)
    {
        var queryParts = new []
        {
            fullQuery.Substring(1, fullQuery.LastIndexOf('&') - 1), 
            fullQuery.Substring(fullQuery.LastIndexOf('&') + 1)
        };

        var attachmentIndex = -1;
        foreach (var queryPart in queryParts)
        {
            var queryResults = Strings.Split(queryPart.TrimStart("?".ToCharArray()), "=");

            var queryKey = queryResults[0];
            var queryValue = queryResults[1];

            if (queryKey == "index")
                attachmentIndex = int.TryParse(queryValue, out var index) ? index : -1;
        }

        return attachmentIndex;
    }

    /// <summary>
    /// Finds the attachment whose Index equals index; a negative index or an empty list gives
    /// false.
    /// </summary>
    private bool TryGetAttachmentFromIndex(int index, out PreviewAttachmentDetails attachment)
    {
        attachment = null;

        if (index < 0)
            return false;

        if (Attachments == null || !Attachments.Any())
            return false;

        var attach = Attachments.FirstOrDefault(a => a.Index == index);
        if (attach != null)
            attachment = attach;

        return attachment != null;
    }

    /// <summary>
    /// Returns the temp-folder path for the attachment's cleaned file name, or an empty string for
    /// an unknown index.
    /// </summary>
    private string GetAttachmentSavePath(int attachmentIndex)
    {
        if (TryGetAttachmentFromIndex(attachmentIndex, out var previewAttachmentDetails) == false)
            return string.Empty;

        var fileName = GetAttachmentFileName(previewAttachmentDetails);
        return Path.Combine(WindowsUtils.TempLocation(), fileName);
    }

    /// <summary>
    /// Keeps FileName unless it has no extension while DisplayName has one. It then strips the
    /// characters RemoveInvalidCharacters rejects for the server found by the attachment's Url.
    /// </summary>
    private static string GetAttachmentFileName(PreviewAttachmentDetails attachment)
    {
        var fileName = attachment.FileName;
        var hasDisplayName = !string.IsNullOrEmpty(attachment.DisplayName);

        if (!HasFileExtension(fileName) &&
            hasDisplayName &&
            HasFileExtension(attachment.DisplayName))
            fileName = attachment.DisplayName;

        var server = ServerCollection.Current[attachment.Url];
        return DMFStringProcessing.RemoveInvalidCharacters(fileName, server, false);
    }

    /// <summary>
    /// Opens the file only if the download to its temp path succeeded.
    /// </summary>
    private void DownloadAndOpenAttachment(int attachmentIndex)
    {
        var filePath = GetAttachmentSavePath(attachmentIndex);
        if (DownloadAttachmentToTempLocation(attachmentIndex, filePath))
            FileHelper.OpenTempFile(filePath);
    }

    /// <summary>
    /// Downloads one attachment by index to savePath, taking URLs from CurrentItem, or from the
    /// last LoadFilePreview call when CurrentItem is null. A .msg target is written as .eml first,
    /// then converted to .msg at savePath with Aspose.Email, and the .eml is removed. For "Re.msg"
    /// the bytes go to "Re.eml", which is reloaded and saved as "Re.msg". Any failure is logged and
    /// returns false.
    /// </summary>
    private bool DownloadAttachmentToTempLocation(int attachmentIndex, string savePath)
    {
        try
        {
            if (TryGetAttachmentFromIndex(attachmentIndex, out var previewAttachmentDetails) == false)
                return false;
            
            if (string.IsNullOrEmpty(savePath))
                return false;

            var webUrl = CurrentItem?.WebAppURL ?? _webUrl;
            var siteUrl = CurrentItem?.SitePath ?? _webUrl;
            var fileUrl = CurrentItem?.FullFilePath ?? _fileUrl;

            var server = ServerCollection.Current[webUrl];
            var attachmentBytes = new DMFServiceClient(siteUrl, server)
                .GetEmailAttachment(siteUrl, fileUrl, attachmentIndex);
                
            if (attachmentBytes == null || !attachmentBytes.Any())
                return false;

            var fullSavePath = savePath;
            var hasMsgExtension = false;
            if (savePath.EndsWith(".msg", StringComparison.OrdinalIgnoreCase))
            {
                hasMsgExtension = true;
                fullSavePath = Path.ChangeExtension(savePath, "eml");
            }
            
            // Any existing file at the target is deleted before writing.
            FileHelper.DeleteFile(fullSavePath);
            File.WriteAllBytes(fullSavePath, attachmentBytes);

            if (!hasMsgExtension) 
                return true;

            FileHelper.DeleteFile(savePath);
            var emlMail = MailMessage.Load(fullSavePath, new EmlLoadOptions());
            emlMail.Save(savePath, SaveOptions.DefaultMsg);
            FileHelper.DeleteFile(fullSavePath);
            return true;
        }
        catch (Exception ex)
        {
            Trace.WriteError(ex);
            return false;
        }
    }
    
    /// <summary>
    /// Runs the action synchronously on the panel's dispatcher at Normal priority; a cancelled
    /// token can abort the call before the action runs.
    /// </summary>
    private void DispatcherInvoke(Action action, CancellationToken cancelToken)
    {
        Dispatcher?.Invoke(action, DispatcherPriority.Normal, cancelToken);
    }

    #endregion

    #region INotifyPropertyChanged

    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>
    /// CallerMemberName supplies the calling property's name, so setters call it with no argument.
    /// </summary>
    private void OnPropertyChanged([CallerMemberName] string propertyName = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }


    /// <summary>
    /// Raises PropertyChanged for PagePaddingColumnWidth whenever PadPagingControl changes, since
    /// that property is computed and has no setter of its own to notify.
    /// </summary>
    protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
    {
        base.OnPropertyChanged(e);
        if (e.Property == PadPagingControlProperty)
            OnPropertyChanged(nameof(PagePaddingColumnWidth));
    }

    #endregion
}
