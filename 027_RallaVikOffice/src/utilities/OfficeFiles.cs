/*
 * Abstract base for the per-application file collections: it maps each tracked file to an
 * OfficeFileState and raises FileEditModeChanged when the active file's read-only state flips.
 * Subclasses add files through EnsureFile from their application's open events and drop them with
 * RemoveFile. CommandBars_OnUpdate finds the active file, compares its ReadOnly with the stored
 * LastReadOnly and stores the new value. Dispose unhooks the update handler, disposes the tracked
 * files and empties the map.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using log4net;
using Microsoft.Office.Core;
using MsoUtils = rallavik.office.utilities.OfficeUtils;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Collection class for all OfficeFiles.
    /// </summary>
    public abstract partial class OfficeFiles : MarshalByRefObject, IDisposable
    {
        #region Fields

        /// <summary>
        /// Keyed by the IOfficeFile itself, so adding an equal key a second time fails instead of
        /// replacing its state.
        /// </summary>
        private readonly ConcurrentDictionary<IOfficeFile, OfficeFileState> files = new ConcurrentDictionary<IOfficeFile, OfficeFileState>();
        private CommandBars _bars;
        /// <summary>
        /// Serialises the update handler so that two updates cannot compare and store LastReadOnly
        /// for the same file at once.
        /// </summary>
        private object _commandBarUpdateLock = new object();

        protected bool _disposed = false;

        #endregion Fields

        #region Const

        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        #endregion Const

        #region Delegates

        #endregion Delegates

        #region Events

        public event OfficeFile.OfficeFileEventHandler FileEditModeChanged;

        #endregion Events

        #region Ctors

        protected OfficeFiles(OfficeApplication officeApplication, bool raiseEventsWhenEditModeChanges)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            // CommandBars_OnUpdate reads both values, so they are assigned before the handler is
            // bound.
            OfficeApplication = officeApplication;
            RaiseEventsWhenEditModeChanges = raiseEventsWhenEditModeChanges;
            BindCommandBarsOnUpdate();
        }

        #endregion Ctors

        #region Properties

        protected bool RaiseEventsWhenEditModeChanges { get; set; }

        public OfficeApplication OfficeApplication { get; }

        #endregion Properties

        #region Private Methods

        /// <summary>
        /// Keep this handler fast, it fires a lot and can 'bog down' all associated dispatchers
        /// </summary>
        private void CommandBars_OnUpdate()
        {
            if (!RaiseEventsWhenEditModeChanges)
            {
                return;
            }

            lock (_commandBarUpdateLock)
            {
                try
                {
                    // Matches by reference against the application's active file. When nothing
                    // matches, FirstOrDefault yields a pair with a null key and a null value,
                    // which the next check detects.
                    var file = files.FirstOrDefault(x => ReferenceEquals(x.Key.File, this.OfficeApplication.ActiveFile));
                    if (file.Equals(default(KeyValuePair<IOfficeFile, OfficeFileState>)))
                    {
                        return;
                    }

                    if (file.Key.MonitorEditMode)
                    {
                        // Example: LastReadOnly is true and the file now reports false, so the
                        // event fires once; storing false keeps later updates quiet until the
                        // state flips again.
                        if (file.Key.ReadOnly != file.Value.LastReadOnly)
                        {
                            FileEditModeChanged?.Invoke(file.Key);
                        }
                        file.Value.LastReadOnly = file.Key.ReadOnly;
                    }
                    else
                    {
                        log.Warn($"{MethodBase.GetCurrentMethod().Name} - Skipped active file state check (MonitorEditMode=false).");
                    }
                }
                catch (Exception ex)
                {
                    log.Error(MethodBase.GetCurrentMethod().Name, ex);
                }
            }
        }

        #endregion Private Methods

        #region Protected Methods

        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    // Free other state (managed objects).
                    TryRemoveCommandBarsOnUpdateHandler();

                    try
                    {
                        // An exception from any file's Dispose is logged and leaves the remaining
                        // files undisposed and the map uncleared.
                        foreach (var f in files.Keys)
                        {
                            f.Dispose();
                        }
                        files.Clear();
                    }
                    catch (Exception ex)
                    {
                        log.Error(MethodBase.GetCurrentMethod().Name, ex);
                    }
                }

                _disposed = true;
            }
        }

        #endregion Protected Methods

        #region Public Methods

        /// <summary>
        /// Returning null gives this remoted object a lease that never expires.
        /// </summary>
        public override object InitializeLifetimeService()
        {
            return null;
        }

        public virtual bool EnsureFile(IOfficeFile file)
        {
            // FromFile runs before the add even when the file is already tracked; the result is
            // true only for a new entry.
            return files.TryAdd(file, OfficeFileState.FromFile(file));
        }

        public void RemoveFile(IOfficeFile file)
        {
            OfficeFileState rem;
            // Removing a file that is not tracked does nothing, and the removed state is
            // discarded.
            files.TryRemove(file, out rem);
        }

        public void Dispose()
        {
            Dispose(true);
            // Take yourself off of the Finalization queue
            // to prevent finalization code for this object
            // from executing a second time.
            GC.SuppressFinalize(this);
        }

        #endregion Public Methods
    }
}
