namespace rallavik.office.utilities
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Reflection;
    using System.Text.RegularExpressions;

    using Microsoft.Office.Core;
    using Microsoft.Office.Interop.Word;

    using log4net;

    /// <summary>
    /// This class provides a wrapper for the 4 office applications (excel, powerpoint, word, outlook). 
    /// <para></para><para></para>
    /// By using an <see cref="OfficeFile"/> you can watch for specific events and call wrapper methods specific to each host application.
    /// </summary>
    /// <remarks>
    /// Wrapper interoperability should not be confused as being hosting an object in a container.
    /// </remarks>
    [SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly")]
    public abstract class OfficeFile : MarshalByRefObject, IOfficeFile, IDisposable
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private object _File;
        private readonly OfficeFiles _Files;
        private BackgroundSaveWorker saveObserver;

        /// <summary>
        /// Wraps the native file.
        /// </summary>
        /// <param name="file">Word 2007/2010 <see cref="Document"/> object.</param>
        /// <param name="files">The sub collection that will own this instance.</param>
        internal OfficeFile(object file, OfficeFiles files)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            if (file is null)
                throw new ArgumentNullException(nameof(file));

            File = file;
            _Files = files;
            
            AllowApplicationQuit = true;
        }

        /// <summary>
        /// Gets the native office file object (Workbook,Document,MailItem,Presentation). 
        /// </summary>
        public dynamic File
        {
            get { return _File; }
            set
            {
                if (!ReferenceEquals(value, _File))
                {
                    var oldFile = _File;
                    _File = value;
                    // Raised only when the reference actually changes, with the old and new native
                    // objects; assigning the same object again raises nothing.
                    FileReferenceChanged?.Invoke(oldFile, value);
                }
            }
        }

        private bool _Disposed;

        public OfficeApplication OfficeApplication => _Files.OfficeApplication;

        /// <summary>
        /// Gets or sets ability to turn Custom events on/off any number of levels deep. 
        /// </summary>
        public bool SuspendCustomLogic
        {
            // Custom logic counts as suspended while at least one caller has turned it on and not
            // yet turned it off.
            get { return disableEventsStack == 0 ? false : true; }
            set
            {
                // Each true must be matched by a false: two trues followed by one false still
                // leaves custom logic suspended.
                if (value)
                    disableEventsStack++;
                else
                    disableEventsStack--;

                // An unmatched false would push the count below zero; it is clamped back to zero
                // and logged, so later trues still count from zero.
                if (disableEventsStack < 0)
                {
                    disableEventsStack = 0;
                    if (log.IsWarnEnabled) log.Warn(MethodBase.GetCurrentMethod().Name + @"The 'DisableEventsStack can not be less than 0");
                }
            }
        }

        /// <summary>
        /// Gets or sets the ability to turn office close event listeners  on/off - can be used many levels deep.
        /// </summary>
        /// <remark>
        /// Exceptions can be thrown if you perform an operation on records who have had their close events removed/suspended.
        /// </remark>
        public bool SuspendOfficeCloseEvents { get; set; }
        private int disableEventsStack = 0;

        /// <summary>
        /// Gets or sets a value indicating whether [monitor edit mode].
        /// </summary>
        /// <value>
        /// <c>true</c> if [monitor edit mode]; otherwise, <c>false</c>.
        /// </value>
        public bool MonitorEditMode { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [allow application quit].
        /// </summary>
        /// <value>
        /// <c>true</c> if [allow application quit]; otherwise, <c>false</c>.
        /// </value>
        public bool AllowApplicationQuit { get; set; }

        public abstract String Name { get; }

        public abstract String FullName { get; }

        /// <summary>
        /// Gets the type of the native file.
        /// </summary>
        public abstract Int32 Type { get; }


        public event OfficeFileEventHandler CheckOutCompleted;

        public event OfficeFileEventHandler CheckInCompleted;

        public event OfficeFileEventHandler SaveOverCurrentVersionCompleted;

        public event BackgroundSaveWorker.AfterSaveHandler AfterSave;

        /// <summary>
        /// Owner must handle the resulting FileReferenceChanged event.
        /// </summary>
        public event OfficeFileReferenceChangedEventHandler FileReferenceChanged;
        
        public abstract Boolean Saved { get; set; }

        public abstract Boolean ReadOnly { get; }

        public abstract Boolean IsCheckedOut();

        public abstract void Save();

        public abstract void SaveAs(String url, Int32 type, Boolean addToRecentFiles);

        public virtual void SaveAs(string url, int type)
        {
            this.SaveAs(url, type, true);
        }

        /// <summary>
        /// <para>Gets if the current file was opened via SharePoint Internet Explorer Edit button or not. </para>
        /// <para>If it was then the IE address will be located in <see cref="DocumentProperties"/> with a <see cref="DocumentProperty.Name"/> = _CheckOutSrcUrl</para>
        /// </summary>
        public bool InSharePointDrafts => this.CustomDocumentProperties.Exists(SharePointDraftsProperty);

        /// <summary>
        /// Gets the associated ITM document properties.
        /// </summary>
        public abstract Microsoft.Office.Core.DocumentProperties BuiltInDocumentProperties { get; }

        /// <summary>
        /// Gets the associated ITM document properties.
        /// </summary>
        public abstract Microsoft.Office.Core.DocumentProperties CustomDocumentProperties { get; }

        public abstract ServerProperties ServerProperties { get; }

        /// <summary>
        /// Gets the custom XML parts located within the office document
        /// </summary>
        public abstract CustomXMLParts CustomXmlParts { get; }

        protected readonly String SharePointDraftsProperty = @"_CheckOutSrcUrl";

        public void ReloadObject(String filename)
        {
            this.File = this.OfficeApplication.GetFile(filename);
        }

        /// <summary>
        /// Reloads the object.
        /// </summary>
        public void ReloadObject(Object file)
        {
            this.File = file;
        }


        public virtual void SaveOverCurrentVersion( bool checkOutAfterSave, string versionComments )
        {
            var b = new Behaviour_SaveOverCurrentVersion ( this , checkOutAfterSave , versionComments );
            b.Save();
        }

        public void SaveOverCurrentVersion_Async(bool checkOutAfterSave, string versionComments)
        {
            var b = new Behaviour_SaveOverCurrentVersion(this, checkOutAfterSave, versionComments);
            // SaveOverCurrentVersionCompleted is raised only for the asynchronous save; the
            // synchronous overload raises no event.
            b.SaveCompleted += new OfficeFileEventHandler(saveCurrentVersion_SaveCompleted);
            b.Save_Async();
        }

        private void saveCurrentVersion_SaveCompleted(IOfficeFile file)
        {
            this.SaveOverCurrentVersionCompleted?.Invoke(file);
        }


        /// <summary>
        /// Used to save the document so that we may stay checked out.
        /// </summary>
        /// <param name="url"></param>
        /// <param name="type"></param>
        public void SaveAsAndCheckOut(String url, Int32 type)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            this.SaveAs(url, type);

            var filename = this.FullName;

            //reopen the document by its fullpath filename.
            //the new document needs to be checked out.
            this.Close(OfficeUtils.MsoSaveOptions.DoNotSaveChanges);

            // The check-out is done by file name while the document is closed, and the reopened
            // document replaces File, which raises FileReferenceChanged.
            this.OfficeApplication.CheckOut(filename);
            this.File = this.OfficeApplication.OpenFile(filename);
        }

        public void SaveAsAndCheckOut_Async(String url, Int32 type)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // Unlike SaveAsAndCheckOut, the document stays open and the check-out runs in the
            // background; completion is reported through CheckOutCompleted.
            this.SaveAs(url, type);
            this.CheckOut_Async();
        }

        public void CheckIn_Async(string comments, OfficeUtils.MsoCheckInVersionType type, bool closeDocument)
        {
            if (log.IsInfoEnabled) log.Info($"{MethodBase.GetCurrentMethod().Name} Comments:'{comments}' type:{type} closeDocument:{closeDocument} filename: {FullName}");

            var b = new Behaviour_CheckInAsync(this, comments, type, closeDocument);
            b.CheckInCompleted += new OfficeFileEventHandler(this.CheckIn_Async_Completed);
            b.CheckIn();
        }

        public void CheckIn_Async_Completed(IOfficeFile file)
        {
            this.CheckInCompleted?.Invoke(file);
        }

        public abstract void Close(OfficeUtils.MsoSaveOptions saveChanges);

        public abstract void CheckIn(string comments, OfficeUtils.MsoCheckInVersionType type);

        public abstract void CheckIn(string comments, OfficeUtils.MsoCheckInVersionType type, bool closeDocument);

        public abstract void DiscardCheckout();

        #region checkout

        public virtual void CheckOut()
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            // ExecuteMso runs the ribbon check-out command on the host application, so it acts on
            // whichever document that command applies to.
            if (!this.IsCheckedOut())
            {
                this.OfficeApplication.CommandBars.ExecuteMso("FileCheckOut");
            }

            //if it failed to check out then try again.
            if (!this.IsCheckedOut())
            {
                this.OfficeApplication.CommandBars.ExecuteMso("FileCheckOut");
            }
        }

        public static void CheckOut(OfficeFile file)
        {
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            file.CheckOut();
        }

        public void CheckOut_Async()
        {
            // Defaults: no forced initial check-out, and the check-out is done through the ribbon
            // command.
            this.CheckOut_Async(false, true);
        }

        public void CheckOut_Async(bool forceInitialCheckOut, bool useExecuteMso)
        {
            var behaviour = new Behaviour_CheckOutAsync(this, forceInitialCheckOut, useExecuteMso);
            behaviour.CheckOutCompleted += new OfficeFileEventHandler(this.CheckOut_Async_Completed);
            behaviour.CheckOut();
        }

        private void CheckOut_Async_Completed(IOfficeFile file)
        {
            this.CheckOutCompleted?.Invoke(file);
        }

        #endregion

        public bool IsCheckOutEnabled()
        {
            return this.OfficeApplication.CommandBars.GetEnabledMso("FileCheckOut");
        }

        /// <summary>
        /// Taken from Name, so it includes the leading dot, for example ".docx", or is empty when
        /// the name has no extension.
        /// </summary>
        public string Extension => System.IO.Path.GetExtension(this.Name);

        public bool IsWebDocument
        {
            get
            {
                var file = this.FullName;
                // Only http and https addresses count as web documents; local and UNC paths do
                // not.
                return file.StartsWith(@"http://", StringComparison.OrdinalIgnoreCase)
                  || file.StartsWith(@"https://", StringComparison.OrdinalIgnoreCase);
            }
        }

        public String LocalDraftsLocation
        {
            get
            {
                // While in drafts, FullName points to the local drafts copy rather than to the
                // server address.
                if (this.InSharePointDrafts)
                {
                    //This value gives the local drafts file.
                    return this.FullName;
                }

                throw new InvalidOperationException("This file is not in SharePoint Drafts.");
            }
        }

        #region observe save

        public void ObserveSave()
        {
            // Any running observer is stopped first, so at most one observer raises AfterSave for
            // this file.
            CancelSaveObserver();
            saveObserver = new BackgroundSaveWorker();
            saveObserver.AfterSave += new BackgroundSaveWorker.AfterSaveHandler(saveObserver_AfterSave);
            saveObserver.RunWorkerAsync(this);
        }

        private void saveObserver_AfterSave(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            this.AfterSave?.Invoke(sender, e);
        }

        public Boolean IsObservingSave { get { return (saveObserver != null && saveObserver.IsBusy); } }

        public void CancelSaveObserver()
        {
            // An observer that has already finished keeps its handler attached, because only busy
            // observers are detached and cancelled here.
            if (this.IsObservingSave)
            {
                saveObserver.AfterSave -= new BackgroundSaveWorker.AfterSaveHandler(this.saveObserver_AfterSave);
                saveObserver.CancelWorker();
            }
        }
        #endregion

        public abstract void Open(String fullname);

        public abstract void UnlockServerFile();

        public abstract Boolean ServerLocked { get; }

        public Boolean IsXmlFileFormat()
        {
            return OfficeFile.IsXmlFileFormat(this);
        }

        public static Boolean IsXmlFileFormat(OfficeFile file)
        {
            return OfficeFile.IsXmlFileFormat(file.Extension);
        }

        public static Boolean IsXmlFileFormat(String type)
        {
            // A null or empty extension is treated as the XML format.
            if (string.IsNullOrEmpty(type))
            {
                return true;
            }

            // Every leading dot is removed, so ".docx", "docx" and "..docx" all match the same
            // way.
            type = type.TrimStart(new Char[] { '.' });

            // The format string joins the extensions into "^docx$|^docm$|...", so only a whole
            // extension matches: "docx" matches, but "docx1" and "adocx" do not.
            String regex = String.Format("^docx{0}docm{0}dotx{0}dotm{0}xlsx{0}xlsm{0}xlsb{0}xltx{0}xltm{0}xlam{0}pptx{0}pptm{0}potx{0}potm{0}ppsx{0}ppsm{0}ppam$", "$|^");

            // ToLower makes the match case-insensitive, so "DOCX" matches too.
            return Regex.IsMatch(type.ToLower(), regex);
        }

        public static Boolean SupportsPropertyPromotion(String type)
        {
            // Unlike IsXmlFileFormat, there is no check for null here, so a null type throws.
            type = type.TrimStart(new Char[] { '.' });

            // Binary formats such as doc, xls and ppt are accepted here too, but dot is not.
            String regex = String.Format("^doc{0}docx{0}docm{0}dotx{0}dotm{0}xls{0}xlt{0}xla{0}xlsx{0}xlsm{0}xlsb{0}xltx{0}xltm{0}xlam{0}ppt{0}pot{0}pps{0}pptx{0}pptm{0}potx{0}potm{0}ppsx{0}ppsm{0}ppam$", "$|^");

            return Regex.IsMatch(type.ToLower(), regex);
        }

        public static Boolean IsOfficeFileType(String type)
        {
            type = type.TrimStart(new Char[] { '.' });
            // This is the widest list, adding dot to the property-promotion list; null throws here
            // as well.
            String regex = String.Format("^doc{0}dot{0}docx{0}docm{0}dotx{0}dotm{0}xls{0}xlt{0}xla{0}xlsx{0}xlsm{0}xlsb{0}xltx{0}xltm{0}xlam{0}ppt{0}pot{0}pps{0}pptx{0}pptm{0}potx{0}potm{0}ppsx{0}ppsm{0}ppam$", "$|^");

            return Regex.IsMatch(type.ToLower(), regex);
        }

        #region IDisposable Members

        [SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly")]
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Repeated calls are no-ops, and this base class releases nothing else.
            if (_Disposed)
            {
                return;
            }
            _Disposed = true;
        }
        #endregion IDisposable Members

        public override object InitializeLifetimeService()
        {
            // Returning null gives the remoting proxy an unlimited lifetime, so it is not
            // collected after the default lease runs out.
            return null;
        }

        public delegate void OfficeFileEventHandler(IOfficeFile file);

        public delegate void OfficeFileReferenceChangedEventHandler(object oldFile, object newFile);
    }
}
