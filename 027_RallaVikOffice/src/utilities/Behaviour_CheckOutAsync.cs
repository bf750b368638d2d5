using System;
using System.ComponentModel;
using System.IO;
using System.Threading;
using rallavik.office.utilities;
using Excel = Microsoft.Office.Interop.Excel;
using Word = Microsoft.Office.Interop.Word;

namespace rallavik.office.utilities
{
    internal class Behaviour_CheckOutAsync
    {
        /// <summary>
        /// The shared file whose check-out is driven; never null, as the constructor enforces.
        /// </summary>
        private readonly IOfficeFile file;
        private BackgroundWorker bw;
        private readonly bool _ForceInitialCheckOut;
        private readonly bool _UseExecuteMso;
        private string _FileFullName;

        internal Behaviour_CheckOutAsync(IOfficeFile file) : this(file, false, false)
        {
        }

        internal Behaviour_CheckOutAsync(IOfficeFile file, bool forceInitialCheckOut, bool useExecuteMso)
        {
            if (file == null) throw new ArgumentNullException("file");
            
            this.file = file;
            _ForceInitialCheckOut = forceInitialCheckOut;
            _UseExecuteMso = useExecuteMso;
            _FileFullName = file.FullName;
        }

        internal void CheckOut()
        {
            if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);

            if (file is WordDocument)
            {
                // Store language, and spelling and grammar checking state.
                CheckLanguage = WordDocument.GetCheckLanguage(file.File);
                // The original values are captured before they are overwritten, so the completion
                // handler can put them back.
                SpellingChecked = WordDocument.GetSpellingChecked(file.File);
                GrammarChecked = WordDocument.GetGrammarChecked(file.File);
                // Make sure Check Language, and Select Language are turned off.
                // (Applies to WS1_25 circumstances.)
                WordDocument.SetCheckLanguage(file.File, false);
                // Turn off spelling and grammar checking, for efficiency (by virtue 
                // of being SYSTEM-based.
                WordDocument.SetSpellingChecked(file.File, true);
                WordDocument.SetGrammarChecked(file.File, true);
            }
            bw = new BackgroundWorker();
            bw.DoWork += new DoWorkEventHandler(bw_DoWork);
            bw.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bw_RunWorkerCompleted);
            // The full name is passed as the worker argument and read back as e.Argument, rather
            // than reading file.FullName inside the worker.
            bw.RunWorkerAsync(file.FullName);
        }

        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        private bool CheckLanguage { get; set; }
        private bool SpellingChecked { get; set; }
        private bool GrammarChecked { get; set; }

        internal event OfficeFile.OfficeFileEventHandler CheckOutCompleted;

        #region bw_DoWork
        void bw_DoWork(object sender, DoWorkEventArgs e)
        {
            if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);

            bool forceInitialCheckOut = _ForceInitialCheckOut;
            Excel.Application excelApp=null;
            if (file is ExcelWorkbook)
            {
                excelApp = ((ExcelWorkbook)file).File.Application;
            }
            var attempts = 0;
            // Loops while the application reports the file can still be checked out, so a failed
            // attempt is retried until the check-out takes effect; forceInitialCheckOut guarantees
            // at least one attempt even when CanCheckOut is false. Ten attempts at most, so a
            // check-out that keeps failing, or a menu command that checks out another active file,
            // still ends and reports completion.
            while ((DispatcherUtility.Invoke(() => file.OfficeApplication.CanCheckOut(e.Argument.ToString())) || forceInitialCheckOut) && attempts++ < 10)
            {
                // Alerts are switched off on every pass, before each attempt, because the
                // check-out call can otherwise raise a modal prompt that blocks the loop.
                if (excelApp != null) DispatcherUtility.Invoke(() => excelApp.DisplayAlerts = false);
                // Cleared after the first pass so the forced attempt happens only once; later
                // passes depend on CanCheckOut (and the attempt limit).
                forceInitialCheckOut = false;
                try
                {
                    if (_UseExecuteMso)
                        DispatcherUtility.Invoke((Action)(() =>
                        {
                            file.OfficeApplication.CommandBars.ExecuteMso("FileCheckOut");
                        }));
                    else
                        DispatcherUtility.Invoke((Action)(() =>
                        file.OfficeApplication.CheckOut(e.Argument.ToString())
                        ));
                }
                catch (Exception ex)
                {
                    log.Warn(ex);
                    // A short pause between failed attempts keeps the retry loop from spinning the
                    // UI thread through the dispatcher.
                    Thread.Sleep(100);
                }
            }
            // Alerts are only turned back on after the loop ends; an exception that escapes the
            // loop skips this line.
            if (excelApp!=null) DispatcherUtility.Invoke(() => excelApp.DisplayAlerts = true);
        }
        #endregion bw_DoWork

        #region bw_RunWorkerCompleted
        void bw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);

                try
                {
                    // ExecuteMso checks out the active file, which can leave a different document
                    // object, so the file reference is refreshed from the active file before the
                    // Word settings are restored.
                    if (_UseExecuteMso)
                            DispatcherUtility.Invoke((Func<object>)(() =>
                            {
                                return file.File = file.OfficeApplication.ActiveFile;
                            }));
                    
                    if (file is WordDocument)
                    {
                        // Restore Check Language setting.
                        // (Required for WS1_25 circumstances.)
                        // Restore in this order - in order to preserve launcher settings.
                        DispatcherUtility.Invoke((Action)(() =>
                        {
                            WordDocument.SetCheckLanguage(file.File, CheckLanguage);
                            WordDocument.SetSpellingChecked(file.File, SpellingChecked);
                            WordDocument.SetGrammarChecked(file.File, GrammarChecked);
                        }));
                    }
                }
                catch (Exception ex)
                {
                    // Restore failures are logged but do not stop disposal of the worker or
                    // notification of listeners.
                    log.Info(string.Format("Behaviour_CheckOutAsync: Failed to set WordDocument properties on bw_RunWorkerCompleted. {0}", ex.Message));
                }

                if (bw != null)
                    bw.Dispose();

                if (CheckOutCompleted != null)
                {
                    // Listeners are notified asynchronously on the dispatcher, so the handler
                    // returns before they run.
                    DispatcherUtility.BeginInvoke((Action)(() =>
                    {
                        CheckOutCompleted(file);
                    }));
                }
            }
            catch (Exception ex)
            {
                log.Error(System.Reflection.MethodBase.GetCurrentMethod().Name, ex);
            }
        }
        #endregion bw_RunWorkerCompleted
    }
}
