using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using MsoUtils = rallavik.office.utilities.OfficeUtils;
using log4net;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using log4net.Core;
using System.Runtime.InteropServices;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Summary description for PowerPointPresentation.
    /// </summary>
    public class PowerPointPresentation : OfficeFile
    {
        #region Const

        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        #endregion Const

        public Microsoft.Office.Interop.PowerPoint.Application Application
        {
            get { return OfficeApplication.Application; }
        }

        #region Properties

        public new Microsoft.Office.Interop.PowerPoint.Presentation File
        {
            get { return base.File; }
            set { base.File = value; }
        }

        #endregion Properties

        #region Ctors

        public PowerPointPresentation(Microsoft.Office.Interop.PowerPoint.Presentation file, OfficeFiles files) : base(file, files) { }

        #endregion Ctors

        #region Overrides Property - OLD

        /// <summary>
        /// Used internally when publishing from an external UI
        /// </summary>
        public override bool ServerLocked
        {
            get
            {
                try
                {
                    // Checked out: returns IsCheckedOut again, which is true here; otherwise the
                    // combined ReadOnly state decides.
                    if (!this.IsCheckedOut())
                    {
                        return this.ReadOnly;
                    }
                    else
                    {
                        return this.IsCheckedOut();
                    }

                }
                catch (COMException e)
                {
                    // A locked document is detected by matching the text of the COM error, which
                    // depends on the Office display language; other COM errors are thrown again.
                    if (e.Message.Contains(@"This command is not allowed because the document is locked."))
                    { 
                        return true;
                    }
                    throw;
                }
            }
        }

        #endregion Overrides Property - OLD

        #region Overrides Property

        /// <summary>
        /// The name of the <see cref="File"/>.
        /// </summary>
        public override string Name
        {
            get { return this.File.Name; }
        }

        /// <summary>
        /// The fully defined name of <see cref="File"/>.  When <see cref="InSharePointDrafts"/> is true,
        /// returns a user <see cref="SharePointDraftsProperty"/>.
        /// </summary>
        public override string FullName
        {
            get
            {
                if (InSharePointDrafts)
                {
                    // For drafts the server location comes from a custom property, and is empty
                    // when that property is absent.
                    return this.CustomDocumentProperties.TryGetPropertyValue<string>(SharePointDraftsProperty, String.Empty);
                }
                return this.File.FullName;
            }
        }

        /// <summary>
        /// Gets the type for the document based in the <see cref="OfficeFile.Extension"/>.
        /// </summary>
        /// <returns></returns>
        public override int Type
        {
            get { return ppGetFileFormat(this.Extension); }
        }

        /// <summary>
        /// Retrieves/sets the state of the <see cref="File"/> with respect to saving.
        /// </summary>
        public override bool Saved
        {
            [DebuggerStepThrough]
            get { return MsoUtils.ToBool(this.File.Saved); }
            // Saved maps the bool to an MsoTriState, as PowerPoint stores it that way.
            set { this.File.Saved = MsoUtils.ToMsoTriState(value); }
        }

        /// <summary>
        /// Will determine if the file can be checkout in, or if the file is marked Read-Only
        /// because of a people editing it on the server through the web browser.
        /// </summary>
        public override bool ReadOnly
        {
            [DebuggerStepThrough]
            get { return MsoUtils.ToBool(this.File.ReadOnly) || IsServerReadOnly() || IsCheckedInAndRequiredCheckout(); }
        }

        /// <summary>
        /// Gets a collection of the built-in document properties for the specified <see cref="File"/>.
        /// </summary>
        public override DocumentProperties BuiltInDocumentProperties
        {
            get { return (DocumentProperties)this.File.BuiltInDocumentProperties; }
        }

        /// <summary>
        /// Gives the collection of the custom document properties for the file.
        /// </summary>
        public override DocumentProperties CustomDocumentProperties
        {
            get { return (DocumentProperties)this.File.CustomDocumentProperties; }
        }

        /// <summary>
        /// Gives the server based properties associated with the document.
        /// </summary>
        public override ServerProperties ServerProperties
        {
            get { return new ServerProperties(this.File.CustomXMLParts); }
        }

        /// <summary>
        /// Custom XMLParts of this file.
        /// </summary>
        public override CustomXMLParts CustomXmlParts
        {
            get { return this.File.CustomXMLParts; }
        }

        #endregion Overrides Property

        #region Overrides Methods

        /// <summary>
        /// Check the file is checked out.
        /// </summary>
        /// <returns></returns>
        public override bool IsCheckedOut()
        {
            try
            {
                // CanCheckIn stands in as the checked-out test; any failure counts as not checked
                // out.
                return this.File.CanCheckIn();
            }
            catch
            {
                return false;
            }
        }

        public override void Save()
        {
            try
            {
                // Custom logic is suspended for the duration of the save and restored even if the
                // save throws.
                SuspendCustomLogic = true;
                this.File.Save();
            }
            finally
            {
                SuspendCustomLogic = false;

            }
        }

        public override void SaveAs(string url, int type, bool addToRecentFiles)
        {
            try
            {
                SuspendCustomLogic = true;
                this.File.SaveAs(url, GetPpSaveAsFileType(type));
                // Removes the new path from the recent-files list when the caller asked not to add
                // it.
                if (!addToRecentFiles)
                    HKCU.ppRemoveRecentFilesEntry(this.OfficeApplication.Version, url);
            }
            finally
            {
                SuspendCustomLogic = false;

            }
        }

        public override void CheckIn(string comments, OfficeUtils.MsoCheckInVersionType type)
        {
            this.CheckIn(comments, type, true);
        }

        public override void CheckIn(string comments, OfficeUtils.MsoCheckInVersionType type, bool closeDocument)
        {
            // The name is captured before check-in, because the file is closed by then and can no
            // longer be asked for it.
            string fullname = this.FullName;
            this.File.CheckInWithVersion(true, comments, false, OfficeUtils.GetPowerPointCheckInVersionType(type));
            if (!closeDocument)
                Open(fullname);
        }

        public override void DiscardCheckout()
        {
            ((_Presentation)this.File).CheckInWithVersion(false, System.Type.Missing, System.Type.Missing, System.Type.Missing);
        }

        public override void Close(MsoUtils.MsoSaveOptions saveChanges)
        {
            try
            {
                SuspendCustomLogic = true;
                // Monitoring stops before closing so the closing file raises no further edit-mode
                // events.
                this.MonitorEditMode = false;

                if (saveChanges == MsoUtils.MsoSaveOptions.DoNotSaveChanges)
                {
                    // Marking the file as saved keeps PowerPoint from prompting to save when it
                    // closes.
                    this.Saved = true;
                }

                if (saveChanges == MsoUtils.MsoSaveOptions.SaveChanges)
                {
                    // Saves only when there are unsaved changes, so an unchanged file is not saved
                    // again.
                    if (!this.Saved)
                    {
                        this.Save();
                    }
                }
                this.File.Close();
            }
            finally
            {
                SuspendCustomLogic = false;
            }
        }

        public override void Open(string fullname)
        {
            try
            {
                SuspendCustomLogic = true;
                this.File = this.OfficeApplication.OpenFile(fullname);
            }
            finally
            {
                SuspendCustomLogic = false;
            }
        }

        public override void UnlockServerFile()
        {
            try
            {
                // Failures are only logged, so callers cannot tell whether the server file
                // changed.
                this.File.LockServerFile();
            }
            catch (Exception e)
            {
                if (log.IsWarnEnabled)
                {
                    log.Warn("Unable to unlock file.", e);
                }
            }
        }

        #endregion Overrides Methods


        /// <summary>
        /// Collection object that represents all the Slide objects in the specified
        /// PowerPoint presentation.
        /// </summary>
        public Microsoft.Office.Interop.PowerPoint.Slides Slides
        {
            get { return this.File.Slides; }
        }

        /// <summary>
        /// Collection object that represents all the Design objects in the specified
        /// PowerPoint presentation.
        /// </summary>
        public Microsoft.Office.Interop.PowerPoint.Designs Designs
        {
            get { return this.File.Designs; }
        }

        /// <summary>
        /// Microsoft.Office.Interop.PowerPoint.Master object that represents the notes
        /// master for the specified PowerPoint presentation.
        /// </summary>
        public Microsoft.Office.Interop.PowerPoint.Master NotesMaster
        {
            get { return this.File.NotesMaster; }
        }

        /// <summary>
        /// Microsoft.Office.Interop.PowerPoint.Master object that represents the handout
        /// master for the specified PowerPoint presentation.
        /// </summary>
        public Microsoft.Office.Interop.PowerPoint.Master HandoutMaster
        {
            get { return this.File.HandoutMaster; }
        }

        private bool IsServerReadOnly()
        {
            // Relies on the active window's caption, so it reflects whichever window is active
            // rather than this file's own window.
            return this.OfficeApplication.ActiveWindowCaption.Contains("[Read-Only]");
        }

        [DebuggerStepThrough]
        private bool IsCheckedInAndRequiredCheckout()
        {
            try
            {
                this.File.CanCheckIn();
                return false;
            }
            catch (COMException e)
            {
                // Refused check-in is detected by matching the COM error text; other COM errors
                // are thrown again.
                if (e.Message.Contains(@"Presentation cannot be modified"))
                {
                    return true;
                }
                throw;
            }
        }

        /// <summary>
        /// Map the file name extension to its Microsoft PowerPoint
        /// Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType number.
        /// Invalid mappings will fail.
        /// </summary>
        /// <param name="extensionOrFilename">Extension or filename to identify.</param>
        /// <returns>Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType number.</returns>
        public static int ppGetFileFormat(string extensionOrFilename)
        {
            // If it's a filename, strip away the name, basically we only want the extension.
            if (extensionOrFilename.Contains("."))
            {
                // Anything containing a dot is treated as a file name, so ".pptx" and "deck.pptx"
                // both become "pptx".
                extensionOrFilename = Path.GetExtension(extensionOrFilename);
                extensionOrFilename = extensionOrFilename.TrimStart(new Char[] { '.' });
            }

            switch (extensionOrFilename.ToLower())
            {
                case "pptx":
                    return (int)PpSaveAsFileType.ppSaveAsOpenXMLPresentation;
                case "pptm":
                    return (int)PpSaveAsFileType.ppSaveAsOpenXMLPresentationMacroEnabled;
                case "potx":
                    return (int)PpSaveAsFileType.ppSaveAsOpenXMLTemplate;
                case "potm":
                    return (int)PpSaveAsFileType.ppSaveAsOpenXMLTemplateMacroEnabled;
                case "ppam":
                    return (int)PpSaveAsFileType.ppSaveAsOpenXMLAddin;
                case "ppsx":
                    return (int)PpSaveAsFileType.ppSaveAsOpenXMLShow;
                case "ppsm":
                    return (int)PpSaveAsFileType.ppSaveAsOpenXMLShowMacroEnabled;
                case "ppt":
                    return (int)PpSaveAsFileType.ppSaveAsPresentation;
                case "pot":
                    return (int)PpSaveAsFileType.ppSaveAsTemplate;
                case "pps":
                    return (int)PpSaveAsFileType.ppSaveAsShow;
                case "pdf":
                    return (int)PpSaveAsFileType.ppSaveAsPDF;
                case "html":
                    return (int)PpSaveAsFileType.ppSaveAsHTML;
                case "mht":
                    return (int)PpSaveAsFileType.ppSaveAsWebArchive;
                case "xps":
                    return (int)PpSaveAsFileType.ppSaveAsXPS;
                case "thmx":
                    return (int)PpSaveAsFileType.ppSaveAsOpenXMLTheme;
                case "ppa":
                    return (int)PpSaveAsFileType.ppSaveAsAddIn;
                case "xml":
                    return (int)PpSaveAsFileType.ppSaveAsXMLPresentation;
                case "gif":
                    return (int)PpSaveAsFileType.ppSaveAsGIF;
                case "jpg":
                    return (int)PpSaveAsFileType.ppSaveAsJPG;
                case "png":
                    return (int)PpSaveAsFileType.ppSaveAsPNG;
                case "tif":
                    return (int)PpSaveAsFileType.ppSaveAsTIF;
                case "bmp":
                    return (int)PpSaveAsFileType.ppSaveAsBMP;
                case "emf":
                    return (int)PpSaveAsFileType.ppSaveAsEMF;
                case "rtf":
                    return (int)PpSaveAsFileType.ppSaveAsRTF;
                default:
                    // Any extension not listed here, in any letter case, throws.
                    throw new InvalidOperationException("Invalid file extension.");
            }
        }

        private static PpSaveAsFileType GetPpSaveAsFileType(int type)
        {
            // Rejects any number that is not a PpSaveAsFileType value before the cast.
            if (!Enum.IsDefined(typeof(PpSaveAsFileType), type))
            {
                throw new InvalidOperationException(String.Format("'{0}' is an invalid value for PowerPoint.ppSaveAsFileType", type));
            }

            return (PpSaveAsFileType)type;
        }
    }
}
